' Reads insurance and hospital lookup data from an Oracle database over OleDb and returns each
' result as a DataTable. Every method opens its own connection from the AppSettings connection
' string and binds values to positional "?" placeholders. It loads the reader into a table and
' disposes the command and connection in Finally. The credit limit and credit bill post date
' queries filter on the "HoCode" entry of the current web session, so they need a live
' HttpContext. On any exception the methods log through SaveTextToFile and return Nothing instead
' of throwing, so callers must check for Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Partial Public Class InsuranceDAL
#Region "Insurance "
    ''' <summary>
    ''' Returns at most one row: the active credit limit with the latest FROM_DATE for this patient,
    ''' customer and session hospital, joined to the patient's name, address, gender and age. It
    ''' returns an empty table when nothing matches.
    ''' </summary>
    Public Function GetCreditLimit(ByVal PatientNo As String, ByVal CustomerCode As String, Optional ByVal RecpDate As Date = Nothing) As DataTable
        Dim mAppSetting As New AppSettings
        Dim m_Connection As New OleDb.OleDbConnection
        Dim m_Command As New OleDb.OleDbCommand
        Dim qry As String
        Dim oDs As DataSet
        Dim dtLineTypes As DataTable
        dtLineTypes = New DataTable
        oDs = New DataSet
        Try
            m_Connection.ConnectionString = mAppSetting.GetConnectionString
            m_Connection.Open()
            m_Command.Connection = m_Connection


            ' qry is never assigned before this, but VB's & treats Nothing as an empty string, so
            ' the text simply starts here.
            qry = qry & "SELECT opcreditlimit.FROM_DATE, "
            qry = qry & "  opcreditlimit.TO_DATE, "
            qry = qry & "  opcreditlimit.CREDIT_GIVEN, "
            qry = qry & "  opcreditlimit.CREDIT_LIMIT,opcreditlimit.opc_remarks, "
            qry = qry & "  patient.ptc_ptname, "
            qry = qry & "  Patient.Ptc_Loadd1 Ptc_Loadd1,"
            qry = qry & " Patient.Ptc_Loadd2 Ptc_Loadd2,"
            qry = qry & " Patient.Ptc_Loadd3 Ptc_Loadd3,"
            qry = qry & " Patient.Ptc_Loadd4 Ptc_Loadd4,Patient.Ptc_Lopin Ptc_Lopin,"
            qry = qry & " Patient.Ptc_Sex,"
            ' DECODE maps the sex code to a label, with any other code falling to 'Other'. The age
            ' text joins only the non-zero parts. For example, year 5, month 3 and day 0 give '5Y
            ' ' then '3M ' then '', so Ptage is "5Y 3M ".
            qry = qry & " DECODE(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Gender, DECODE(NVL(patient.PTN_YEARAGE,0),0,'',patient.PTN_YEARAGE"
            qry = qry & " ||'Y ') || Decode(Nvl(Patient.Ptn_Monthage,0),0,'',Patient.Ptn_Monthage|| 'M ')|| Decode(Nvl(Patient.Ptn_Dayage,0),0,'',Patient.Ptn_Dayage||'D ') As Ptage, "
            qry = qry & " NVL(patient.PTN_YEARAGE,0) PTN_YEARAGE "
            qry = qry & " FROM opcreditlimit, "
            qry = qry & "  patient "
            qry = qry & "WHERE opcreditlimit.pT_no               =? "
            qry = qry & "AND opcreditlimit.cu_code               =? "
            qry = qry & "AND opcreditlimit.OPC_MHCODE               =? "
            qry = qry & "AND patient.pt_no                       =opcreditlimit.pt_no "
            ' A null CREDIT_STATUS counts as 'N', so rows with no status are still treated as
            ' active.
            qry = qry & "AND NVL(opcreditlimit.CREDIT_STATUS,'N')='N' "
            qry = qry & "ORDER BY from_date DESC"
            ' ROWNUM is assigned before ORDER BY, so the sorted query is wrapped first. Without
            ' the wrapper, ROWNUM = 1 would keep an arbitrary row instead of the newest one.
            qry = "SELECT * FROM (" & qry & ") WHERE ROWNUM = 1"

            m_Command.CommandText = qry
            ' OleDb binds parameters by position, not by name. They must be added in placeholder
            ' order: patient, customer, then hospital code.
            m_Command.Parameters.AddWithValue("@PatientNo", PatientNo)
            m_Command.Parameters.AddWithValue("@CustomerCode", CustomerCode)
            ' Convert.ToString turns a missing session entry into an empty string rather than
            ' throwing.
            m_Command.Parameters.AddWithValue("@HoCode", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            Using dr As OleDb.OleDbDataReader = m_Command.ExecuteReader
                dtLineTypes.Load(dr)
            End Using
            m_Connection.Close()
            Return dtLineTypes
        Catch Ex As Exception
            ' The log line records the class, method and requested URL, and the caller receives
            ' Nothing instead of an exception.
            mAppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")

            Return Nothing
        Finally
            m_Command.Dispose()
            m_Connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every pod_date row flagged 'CBP' for the session hospital. This may be zero or
    ''' several rows, and the caller decides which to use.
    ''' </summary>
    Public Function GetCreditBillPostDate() As DataTable
        Dim mAppSetting As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim qry As String
        Dim dt As DataTable
        dt = New DataTable
        Try
            oConn.ConnectionString = mAppSetting.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            qry = "select pod_date " & _
                  "from post " & _
                  "where poc_flag = 'CBP' " & _
                  "and MH_code=?"
            oCmd.CommandText = qry
            ' ASP.NET session keys are case-insensitive, so "HOCODE" reads the same entry as
            ' "HoCode" elsewhere in this class.
            oCmd.Parameters.AddWithValue("@HoCode", Convert.ToString(System.Web.HttpContext.Current.Session("HOCODE")))
            Using oDr As OleDb.OleDbDataReader = oCmd.ExecuteReader
                dt.Load(oDr)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            mAppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    Public Function GetHospital() As DataTable
        Dim mAppSetting As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim dt As DataTable
        dt = New DataTable
        Dim qry As String = ""
        Dim Str As String = ""
        Try
            oConn.ConnectionString = mAppSetting.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            qry = "Select Hoc_Centralhospital From Hospital"
            oCmd.CommandText = qry
            ' ExecuteScalar reads only the first column of the first row. Convert.ToString turns a
            ' null or a missing row into text that is not "Y", so only an explicit "Y" takes the
            ' multi-hospital branch.
            Dim val As Object = Convert.ToString(oCmd.ExecuteScalar)
            If val = "Y" Then
                qry = "Select Mh_Code,Mhc_Desc From Multihospital Order By Mhc_Desc"
            Else
                ' The aliases give both branches the same column names, Mh_Code and Mhc_Desc, so
                ' callers bind the result the same way either way.
                qry = "Select Ho_Code Mh_Code,Hoc_Name Mhc_Desc From Hospital Order By Hoc_Name"
            End If
            oCmd.CommandText = qry
            Using oDr As OleDb.OleDbDataReader = oCmd.ExecuteReader
                dt.Load(oDr)
            End Using

            oConn.Close()
            Return dt
        Catch ex As Exception
            mAppSetting.SaveTextToFile("InsuranceDAL - Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", " & "Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            ' Logging qry shows which of the two queries was running when the failure happened.
            mAppSetting.SaveTextToFile(qry, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the central-hospital flag as a table with one row per Hospital row, and NVL turns a
    ''' null flag into 'N'.
    ''' </summary>
    Public Function CheckHospital() As DataTable
        Dim mAppSetting As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim dt As DataTable
        dt = New DataTable
        Dim qry As String = ""
        Dim Str As String = ""
        Try
            oConn.ConnectionString = mAppSetting.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            qry = "Select Nvl(Hoc_Centralhospital,'N') Centralhospital From Hospital"
            oCmd.CommandText = qry
            Using oDr As OleDb.OleDbDataReader = oCmd.ExecuteReader
                dt.Load(oDr)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            mAppSetting.SaveTextToFile("InsuranceDAL - Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", " & "Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            mAppSetting.SaveTextToFile(qry, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
#End Region
#Region "Patient Insurance Department Details"
    ''' <summary>
    ''' Lists the departments covered by one patient insurance record, with the visit count, visit
    ''' limit and admitted IP number for each, sorted by department description.
    ''' </summary>
    Function GetPatinsuranceDept(ByVal InsSlNo As String, ByVal PatientNo As String) As DataTable
        Dim mAppSetting As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim dt As DataTable
        dt = New DataTable
        Dim str As String = ""
        Try
            oConn.ConnectionString = mAppSetting.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            str = "Select rownum Slno, INS_SLNO, PT_NO, "
            str += " PATINSURANCEDEPT.DP_CODE DpCode, DPN_VISITCOUNT visitcnt, DPC_ADMITTEDIPNO, DPN_VISTLIMIT maxlimit,DPC_DESC dptdesc "
            str += " From PATINSURANCEDEPT,Department where PATINSURANCEDEPT.dp_code=Department.dp_code "
            ' The placeholders are bound in this order: insurance serial number, then patient
            ' number.
            str = str & " And INS_SLNO=? and PT_NO=? order by DPC_DESC "
            oCmd.CommandText = str
            ' If() replaces a Nothing argument with an empty string, so AddWithValue always
            ' receives a String value.
            oCmd.Parameters.AddWithValue("@InsSlNo", If(InsSlNo, ""))
            oCmd.Parameters.AddWithValue("@PatientNo", If(PatientNo, ""))
            Using oDr = oCmd.ExecuteReader
                dt.Load(oDr)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            mAppSetting.SaveTextToFile("InsuranceDAL - Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", " & "Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            ' The full SQL text is written to the log next to the error message to help find the
            ' failing query.
            mAppSetting.SaveTextToFile(str, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
#End Region
End Class
