' Lists open visit-reference requests from VISITREQMAST, closes them, and converts a request into
' a cross-visit record. GetPendingRequest reads the requests that are neither closed nor
' cancelled. CloseRequest closes a batch of them in one transaction. ConvertCrossVisit generates a
' cross-visit serial, closes the request with that serial and inserts a PATCROSSVISIT row, all in
' one transaction so that both writes happen or neither does. GetVisitParameter reads a
' per-hospital setting chosen by the hospital code in the session. Each method opens its own OleDb
' connection, logs exceptions through AppSettings.SaveTextToFile, and reports failure as False or
' Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Data.OleDb
Imports System.Reflection

Public Class PendingReferenceRequestDAL
    ''' <summary>
    ''' Sends Nothing as DBNull.Value so that an unset DTO field becomes SQL NULL; any other value
    ''' passes through unchanged.
    ''' </summary>
    Private Shared Function DbValue(ByVal Value As Object) As Object
        If Value Is Nothing Then Return DBNull.Value
        Return Value
    End Function
    ''' <summary>
    ''' A request counts as pending when both VRC_CLOSE and VRC_CANCEL are NULL. An empty or omitted
    ''' VisitType returns both 'I' and 'O' requests. The inner joins drop any request whose patient,
    ''' salutation, target doctor or requesting doctor row is missing.
    ''' </summary>
    Public Function GetPendingRequest(Optional ByVal VisitType As String = "") As DataTable
        Dim _appset As New AppSettings()
        Dim _DT As DataTable = New DataTable()
        Dim MyCommand As New OleDbCommand
        Dim MyConnection As New OleDbConnection
        Dim MySql As String = ""

        Try
            MyConnection.ConnectionString = _appset.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection

            ' RwNum is a 1-based sequence ordered by visit date, the same order as the final ORDER
            ' BY, so the rows come back numbered 1 to n.
            MySql = "  SELECT ROW_NUMBER() OVER (ORDER BY VISITREQMAST.VRD_VISITDATE) AS RwNum,"
            MySql += "  VISITREQMAST.VRQ_SLNO  as ReqSlNo  , "
            ' Dates are returned as formatted text, not DateTime values. In Oracle, MM is the
            ' month, mi is minutes, hh is 12-hour time, and AM outputs the AM/PM indicator.
            MySql += "       to_char(VISITREQMAST.VRD_DATE,'dd/MM/yyyy hh:mi:ss AM') as ReqDate  , "
            MySql += "       VISITREQMAST.PT_NO    as PtNo    , "
            ' IpNo and OutletCode come from the patient's most recent admission, the one with the
            ' maximum IPD_DATE. For a patient with no admission, these subqueries give NULL.
            MySql += "       (SELECT IP_NO FROM ipadmiss WHERE Pt.PT_NO=ipadmiss.PT_NO AND IPD_DATE=(SELECT max(IPD_DATE) FROM ipadmiss WHERE Pt.PT_NO=ipadmiss.PT_NO)) as IpNo   , "
            MySql += "       (SELECT NURSTATION.ou_code FROM ipadmiss,nurstation,bed  WHERE Pt.PT_NO=ipadmiss.PT_NO AND IPD_DATE=(SELECT max(IPD_DATE) FROM ipadmiss WHERE Pt.PT_NO=ipadmiss.PT_NO) and IPADMISS.BD_CODE=BED.BD_CODE AND BED.NS_CODE=NURSTATION.NS_CODE) as OutletCode   , "
            MySql += "       salutation.SAC_ALIAS ||' '|| Pt.PTC_PTNAME   as PtName   , "
            MySql += "       to_char((SELECT max(IPD_DATE) FROM ipadmiss WHERE Pt.PT_NO=ipadmiss.PT_NO),'dd/MM/yyyy hh:mi:ss AM') as AdmitDate   , "
            MySql += "       VISITREQMAST.do_code as ReqToDoCode, "
            MySql += "       REQTODOC.DOC_NAME as ReqToDoc, "
            MySql += "       VISITREQMAST.VRC_REQBY    , "
            MySql += "       REQBYDOC.DOC_NAME as ReqByDoc,   "
            MySql += "       VISITREQMAST.VRC_REMARKS as ReqRemark , "
            MySql += "       to_char(VISITREQMAST.VRD_VISITDATE,'dd/MM/yyyy')  as VisitDate, "
            MySql += "       VISITREQMAST.VSC_TYPE  as VisitType, "
            MySql += "       decode(VISITREQMAST.VSC_TYPE,'I','Reference To IP','O','Reference To OP') as ReqTypeDesc , "
            MySql += "       VISITREQMAST.VRC_CANCEL   , "
            MySql += "       VISITREQMAST.VRC_CLOSE   , "
            MySql += "       VISITREQMAST.VSC_SLNO    ,  "
            MySql += "       VISITREQMAST.US_CODE     , "
            MySql += "       VISITREQMAST.VRC_CLOSEDUSCODE , "
            MySql += "       VISITREQMAST.VRD_CLOSEDDATE,   "
            ' A NULL request type is treated as 'R' and shown as Routine. Codes other than R, U
            ' and E give NULL.
            MySql += "       DECODE(nvl(VISITREQMAST.VRC_REQTYPE,'R'),'R','Routine','U','Urgent','E','Emergency') as RequestType   "
            MySql += " FROM    VISITREQMAST,Doctor ReqToDoc,Doctor ReqByDoc,Patient Pt,salutation "
            MySql += " WHERE VISITREQMAST.PT_NO=Pt.PT_NO"
            MySql += " AND Pt.SA_CODE=salutation.SA_CODE "
            MySql += " AND REQTODOC.DO_CODE=VISITREQMAST.DO_CODE "
            MySql += " AND REQBYDOC.DO_CODE=VISITREQMAST.VRC_REQBY "
            MySql += " AND VISITREQMAST.VRC_CLOSE IS NULL  "
            MySql += " AND VISITREQMAST.VRC_CANCEL IS NULL "
            If String.IsNullOrEmpty(VisitType) Then
                MySql += " and  VSC_TYPE in('I' , 'O')       "
            Else
                ' The single ? is bound by position, so the parameter name is only a label.
                MySql += " and  VSC_TYPE=?"
                MyCommand.Parameters.AddWithValue("VSC_TYPE", VisitType)
            End If
            MySql += " ORDER BY VRD_VISITDATE"
            MyCommand.CommandText = MySql
            Using _DataReader As OleDbDataReader = MyCommand.ExecuteReader
                _DT.Load(_DataReader)
            End Using
            Return _DT
        Catch ex As Exception
            Dim _AppSettings As AppSettings = _appset
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Marks every request in the list as closed, recording the user and the server time, in one
    ''' transaction. A failure on any item rolls back the whole batch. An empty list commits nothing
    ''' and returns True. Requests that are already closed are not filtered out.
    ''' </summary>
    Public Function CloseRequest(ByVal _PendingReferenceRequestDtoList As List(Of PendingReferenceRequestDto)) As Boolean
        Dim Query As String = ""
        Dim MyCommand As New OleDbCommand
        Dim MyConnection As New OleDbConnection
        Dim MyTrans As OleDbTransaction = Nothing
        Dim _appset As New AppSettings
        Try
            MyConnection.ConnectionString = _appset.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            MyTrans = MyConnection.BeginTransaction
            MyCommand.Transaction = MyTrans
            For Each _PendingReferenceRequestDto As PendingReferenceRequestDto In _PendingReferenceRequestDtoList
                Query = " UPDATE VISITREQMAST"
                Query += "   SET VRC_CLOSE = 'Y', "
                Query += "       VRC_CLOSEDUSCODE = ?, "
                Query += "       VRD_CLOSEDDATE = sysdate "
                Query += " WHERE VRQ_SLNO = ?  "
                MyCommand.CommandText = Query
                ' The same command is reused on each pass, so the parameters must be cleared.
                ' Otherwise they would pile up, and positional binding would keep using the first
                ' item's values.
                MyCommand.Parameters.Clear()
                MyCommand.Parameters.AddWithValue("VRC_CLOSEDUSCODE", DbValue(_PendingReferenceRequestDto.UserCode))
                MyCommand.Parameters.AddWithValue("VRQ_SLNO", DbValue(_PendingReferenceRequestDto.VrqSlNo))
                MyCommand.ExecuteNonQuery()
            Next
            MyTrans.Commit()
            Return True
        Catch ex As Exception
            Dim _AppSettings As AppSettings = _appset : _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            If MyTrans IsNot Nothing Then MyTrans.Rollback()
            Return False
        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Runs in this order: generate the serial, close the request, then insert the cross-visit row.
    ''' The generated serial is copied into both VscSlNo and CvSlNo on the caller's DTO before the
    ''' writes, so those fields stay changed even if a later step fails and is rolled back.
    ''' </summary>
    Public Function ConvertCrossVisit(ByVal _PendingReferenceRequestDto As PendingReferenceRequestDto) As Boolean
        Dim MyCommand As New OleDbCommand
        Dim MyConnection As New OleDbConnection
        Dim MyTrans As OleDbTransaction = Nothing
        Dim _appset As New AppSettings
        Dim Query As String = ""

        Try
            MyConnection.ConnectionString = _appset.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            MyTrans = MyConnection.BeginTransaction
            MyCommand.Transaction = MyTrans
            ' The database function receives the current year as text, taken from the application
            ' server's clock, together with the hospital code.
            Query = "select gen_crossvisit_slno(?,?) from dual"
            MyCommand.CommandText = Query
            MyCommand.Parameters.Clear()
            MyCommand.Parameters.AddWithValue("YEAR", CStr(DateTime.Now.Year))
            MyCommand.Parameters.AddWithValue("MH_CODE", DbValue(_PendingReferenceRequestDto.MultiHospitalCode))
            _PendingReferenceRequestDto.VscSlNo = CType(MyCommand.ExecuteScalar, String)

            _PendingReferenceRequestDto.CvSlNo = _PendingReferenceRequestDto.VscSlNo

            Query = " UPDATE VISITREQMAST "
            Query += "   SET VRC_CLOSE = 'Y', "
            Query += "       Vsc_slno = ?, "
            Query += "       VRC_CLOSEDUSCODE = ?, "
            Query += "       VRD_CLOSEDDATE = sysdate"
            ' The request must match on both its serial and its doctor code. The affected-row
            ' count is not checked, so the insert below runs whether or not a request row matched.
            Query += " WHERE Vrq_SLNO = ? AND do_code = ?  "

            MyCommand.CommandText = Query
            MyCommand.Parameters.Clear()
            MyCommand.Parameters.AddWithValue("VSC_SLNO", DbValue(_PendingReferenceRequestDto.VscSlNo))
            MyCommand.Parameters.AddWithValue("VRC_CLOSEDUSCODE", DbValue(_PendingReferenceRequestDto.UserCode))
            MyCommand.Parameters.AddWithValue("VRQ_SLNO", DbValue(_PendingReferenceRequestDto.VrqSlNo))
            MyCommand.Parameters.AddWithValue("DO_CODE", DbValue(_PendingReferenceRequestDto.DoCode))
            MyCommand.ExecuteNonQuery()

            Query = " INSERT INTO PATCROSSVISIT (DO_CODE, "
            Query += "                            CV_DATE, "
            Query += "                            CV_CODE, "
            Query += "                            CV_REASON, "
            Query += "                            CV_EDITDATE, "
            Query += "                            CV_SLNO, "
            Query += "                            IP_NO, "
            Query += "                            US_CODE, "
            Query += "                            CV_STATUS, "
            Query += "                            CVC_IPOP, "
            Query += "                            CVC_VRQSLNO, "
            Query += "                            CVC_CLOSE,"
            Query += "                            CVC_MHCODE) "
            Query += "     VALUES (?, "
            ' CvDate is formatted with the invariant culture as dd/MM/yyyy and parsed by to_date
            ' with the same mask. Neither the thread culture nor the session date settings can
            ' change it, and any time of day is dropped.
            Query += "             to_date(?,'dd/MM/yyyy'), "
            Query += "             ?, "
            Query += "             ?, "
            Query += "             sysdate, "
            Query += "             ?, "
            Query += "             ?, "
            Query += "             ?, "
            Query += "             ?, "
            Query += "             ?, "
            Query += "             ?, "
            ' CVC_CLOSE is always written as NULL. The eleven ? placeholders match the order of
            ' the Add calls below.
            Query += "             NULL, "
            Query += "             ?) "
            MyCommand.CommandText = Query
            MyCommand.Parameters.Clear()
            MyCommand.Parameters.AddWithValue("DO_CODE", DbValue(_PendingReferenceRequestDto.DoCode))
            MyCommand.Parameters.AddWithValue("CV_DATE", _PendingReferenceRequestDto.CvDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            MyCommand.Parameters.AddWithValue("CV_CODE", DbValue(_PendingReferenceRequestDto.CvCode))
            MyCommand.Parameters.AddWithValue("CV_REASON", DbValue(_PendingReferenceRequestDto.CvReason))
            MyCommand.Parameters.AddWithValue("CV_SLNO", DbValue(_PendingReferenceRequestDto.CvSlNo))
            MyCommand.Parameters.AddWithValue("IP_NO", DbValue(_PendingReferenceRequestDto.IpNo))
            MyCommand.Parameters.AddWithValue("US_CODE", DbValue(_PendingReferenceRequestDto.UserCode))
            MyCommand.Parameters.AddWithValue("CV_STATUS", DbValue(_PendingReferenceRequestDto.CvStatus))
            MyCommand.Parameters.AddWithValue("CVC_IPOP", DbValue(_PendingReferenceRequestDto.CvcIPOP))
            MyCommand.Parameters.AddWithValue("CVC_VRQSLNO", DbValue(_PendingReferenceRequestDto.CvcVrqSlNo))
            MyCommand.Parameters.AddWithValue("CVC_MHCODE", DbValue(_PendingReferenceRequestDto.MultiHospitalCode))
            MyCommand.ExecuteNonQuery()

            MyTrans.Commit()
            Return True
        Catch ex As Exception
            Dim _AppSettings As AppSettings = _appset : _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            If MyTrans IsNot Nothing Then MyTrans.Rollback()
            Return False
        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns ipc_crossvscode for the hospital code stored in the session under "HoCode". It
    ''' returns Nothing when no row matches and when an exception is logged.
    ''' </summary>
    Public Function GetVisitParameter() As String
        Dim _appset As New AppSettings()
        Dim _Data As String = ""
        Dim MyCommand As New OleDbCommand
        Dim MyConnection As New OleDbConnection
        Dim MySql As String = ""
        Try
            MyConnection.ConnectionString = _appset.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            MySql = "SELECT ipc_crossvscode FROM ipparam where MH_CODE= ?"
            MyCommand.CommandText = MySql
            ' If the session has no HoCode, CStr gives Nothing and DbValue turns it into NULL.
            ' "MH_CODE = NULL" matches no row, so the result is Nothing.
            MyCommand.Parameters.AddWithValue("MH_CODE", DbValue(CStr(HttpContext.Current.Session("HoCode"))))
            _Data = CType(MyCommand.ExecuteScalar, String)
            Return _Data
        Catch ex As Exception
            Dim _AppSettings As AppSettings = _appset
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try
    End Function
End Class
