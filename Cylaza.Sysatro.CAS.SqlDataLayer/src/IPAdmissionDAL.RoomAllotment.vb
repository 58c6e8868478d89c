' Reads admission and room-allotment lookups from the database. These cover the open admission's
' patient, bed and station; a bed's room type and the room class of a room type; a bed's number
' and station; an admission's summed rent; and the gender counts of open admissions in a bed's
' room. Each method opens its own OleDb connection from AppSettings, binds positional "?"
' parameters in placeholder order, and disposes command and connection in Finally. The RT_CODE
' returned by RoomAllotRtCode is the key that RoomAllotRCCODE looks up. On any exception a method
' logs through SaveTextToFile and returns Nothing instead of throwing.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Data.OleDb
Imports System.Web

Partial Public Class IPAdmissionDAL


#Region "get patient data on add new episode"
    ''' <summary>
    ''' Returns one row per open admission of the patient at hospital Mhcode, with name, station
    ''' alias, bed number, salutation alias and bed code. If nothing matches, the table is empty; it
    ''' is Nothing only on error.
    ''' </summary>
    Public Function PatientData(ByVal Ptno As String, ByVal Mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conAppCmn As New OleDbConnection
        Dim cmdAppCmn As New OleDbCommand
        Dim dtAppCmn As New DataTable
        Dim Str As String = ""
        Try
            conAppCmn.ConnectionString = objAppSettings.GetConnectionString()
            conAppCmn.Open()
            cmdAppCmn.Connection = conAppCmn
            ' The tables are joined with comma syntax and WHERE conditions, so dropping any join
            ' condition below turns the result into a cross product.
            Str = Str & "SELECT patient.ptc_ptname, "
            Str = Str & "  NURSTATION.NSC_ALIAS, "
            Str = Str & "  bed.BDC_NO, salutation.SAC_ALIAS,IPADMISS.BD_CODE "
            Str = Str & "FROM patient, "
            Str = Str & "  bed, "
            Str = Str & "  NURSTATION, "
            Str = Str & "  IPADMISS,salutation "
            Str = Str & "WHERE patient.pt_no      =? "
            Str = Str & "AND NURSTATION.NS_CODE   =bed.NS_CODE "
            Str = Str & "AND bed.BD_CODE          =IPADMISS.BD_CODE "
            Str = Str & "AND patient.PT_NO        =IPADMISS.PT_NO "
            Str = Str & "AND bed.BD_CODE          =IPADMISS.BD_CODE AND salutation.SA_CODE=patient.SA_CODE "
            ' A null IPC_STATUS marks an admission as still open; discharged or closed admissions
            ' are excluded by this test alone.
            Str = Str & "AND IPADMISS.IPC_STATUS IS NULL AND IPADMISS.IPC_MHCODE=?"
            cmdAppCmn.CommandText = Str
            ' OleDb binds "?" by position, not name, so these calls must stay in placeholder
            ' order: patient number first, then hospital code. Null arguments are sent as empty
            ' strings rather than DBNull.
            cmdAppCmn.Parameters.AddWithValue("?", If(Ptno, ""))
            cmdAppCmn.Parameters.AddWithValue("?", If(Mhcode, ""))
            Using ordr As OleDbDataReader = cmdAppCmn.ExecuteReader()
                dtAppCmn.Load(ordr)
            End Using
            ' Closes before returning; Finally disposes the connection whether or not this line is
            ' reached.
            conAppCmn.Close()
            Return dtAppCmn
        Catch ex As Exception
            ' The log entry combines class name, method name, exception message and the current
            ' request URL, plus the exception object itself.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs after both the Return and the Catch, so the connection is released on every
            ' path.
            cmdAppCmn.Dispose()
            conAppCmn.Dispose()
        End Try
    End Function
#End Region

#Region "Get the roomtype code based on bd code in ipadmission form"
    ''' <summary>
    ''' Returns the bed's RT_CODE as a string, or Nothing when no bed matches.
    ''' </summary>
    Public Function RoomAllotRtCode(ByVal BdCode As String) As String
        Dim objAppSettings As New AppSettings
        Dim conAppCmn As New OleDbConnection
        Dim cmdAppCmn As New OleDbCommand
        Dim dtAppCmn As New DataTable
        Dim Str As String = ""
        Try
            conAppCmn.ConnectionString = objAppSettings.GetConnectionString()
            conAppCmn.Open()
            cmdAppCmn.Connection = conAppCmn
            Str = "select RT_CODE from bed where bed.bd_code=?"
            cmdAppCmn.CommandText = Str
            cmdAppCmn.Parameters.AddWithValue("?", If(BdCode, ""))
            ' ExecuteScalar gives Nothing when no row matches, and CStr(Nothing) stays Nothing. A
            ' DBNull column makes CStr throw, which is logged and also returns Nothing.
            Return CStr(cmdAppCmn.ExecuteScalar())

        Catch ex As Exception
            ' The caller cannot tell a missing bed from a failed query, since both end as Nothing.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdAppCmn.Dispose()
            conAppCmn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns BDC_NO and NSC_DESC for the bed, joined to its nursing station; a bed whose NS_CODE
    ''' has no station row yields an empty table.
    ''' </summary>
    Public Function GetBdNo(ByVal BdCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conAppCmn As New OleDbConnection
        Dim cmdAppCmn As New OleDbCommand
        Dim dtAppCmn As New DataTable
        Dim Str As String = ""
        Try
            conAppCmn.ConnectionString = objAppSettings.GetConnectionString()
            conAppCmn.Open()
            cmdAppCmn.Connection = conAppCmn
            Str = "select BDC_NO,NSC_DESC from BED,nurstation where BED.NS_CODE=nurstation.NS_CODE and BED.BD_CODE=?"
            cmdAppCmn.CommandText = Str
            cmdAppCmn.Parameters.AddWithValue("?", If(BdCode, ""))
            ' There is no explicit Close here; the connection is closed only when Finally disposes
            ' it.
            Using ordr As OleDbDataReader = cmdAppCmn.ExecuteReader()
                dtAppCmn.Load(ordr)
            End Using
            Return dtAppCmn
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdAppCmn.Dispose()
            conAppCmn.Dispose()
        End Try
    End Function


#End Region
#Region "Get the roomtype code based on Rtcode in ipadmission form"
    ''' <summary>
    ''' Returns the RC_CODE for a room type code, with the same Nothing-on-missing-or-null behaviour
    ''' as RoomAllotRtCode.
    ''' </summary>
    Public Function RoomAllotRCCODE(ByVal RtCode As String) As String
        Dim objAppSettings As New AppSettings
        Dim conAppCmn As New OleDbConnection
        Dim cmdAppCmn As New OleDbCommand
        Dim dtAppCmn As New DataTable
        Dim Str As String = ""
        Try
            conAppCmn.ConnectionString = objAppSettings.GetConnectionString()
            conAppCmn.Open()
            cmdAppCmn.Connection = conAppCmn
            Str = "select RC_CODE from ROOMTYPE where ROOMTYPE.RT_CODE=?"
            cmdAppCmn.CommandText = Str
            cmdAppCmn.Parameters.AddWithValue("?", If(RtCode, ""))
            Return CStr(cmdAppCmn.ExecuteScalar())

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdAppCmn.Dispose()
            conAppCmn.Dispose()
        End Try
    End Function
#End Region

#Region " Retrieve rentdeatl details "
    ''' <summary>
    ''' Returns the total of RDN_AMOUNT rent detail entries for one admission, serial number,
    ''' occupant and hospital code, as text.
    ''' </summary>
    Public Function RoomAllotRdnAmnt(ByVal Slno As String, ByVal Ipno As String, ByVal Occup As String, ByVal Hocode As String) As String
        Dim objAppSettings As New AppSettings
        Dim conAppCmn As New OleDbConnection
        Dim cmdAppCmn As New OleDbCommand
        Dim str As String = ""
        Dim res As String
        Try
            conAppCmn.ConnectionString = objAppSettings.GetConnectionString()
            conAppCmn.Open()
            cmdAppCmn.Connection = conAppCmn
            ' Nvl around Sum makes an empty match return 0 instead of null. A rent row counts if
            ' its Rc_Code is null or equals the admission's current class, which is Ipc_Currccode
            ' or, when that is null, Rc_Code. For example, with Ipc_Currccode null and Rc_Code
            ' 'A', rows with Rc_Code null or 'A' are summed and rows with 'B' are not.
            str = "Select Nvl(Sum(Rn.Rdn_Amount),0) From Rmrentdetl Rn ,Ipadmiss  Ip Where Rn.Ip_No = Ip.Ip_No And  Nvl(Rn.Rc_Code, Nvl(Ip.Ipc_Currccode, Ip.Rc_Code))=Nvl(Ip.Ipc_Currccode, Ip.Rc_Code) And Rm_Slno = ? And Rn.Rmc_Occupby = ? And Rn.Ip_No = ? And Rmc_Mhcode = ?"
            cmdAppCmn.CommandText = str
            ' The binding order follows the placeholders, not the method signature: Slno, Occup,
            ' Ipno, Hocode. Swapping Occup and Ipno would still run but match the wrong rows.
            cmdAppCmn.Parameters.AddWithValue("?", If(Slno, ""))
            cmdAppCmn.Parameters.AddWithValue("?", If(Occup, ""))
            cmdAppCmn.Parameters.AddWithValue("?", If(Ipno, ""))
            cmdAppCmn.Parameters.AddWithValue("?", If(Hocode, ""))
            ' The numeric scalar is converted to its text form, so no matching rows gives "0".
            res = CStr(cmdAppCmn.ExecuteScalar)
            Return res
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdAppCmn.Dispose()
            conAppCmn.Dispose()
        End Try
    End Function
#End Region

#Region "Get gender for bed based on bed code which is more than 0 only"
    ''' <summary>
    ''' Counts open admissions per PTC_SEX across every bed in the same room as bdcode, including
    ''' that bed. Two open admissions, both 'M', give one row (cnt 2, 'M'); an empty room gives no
    ''' rows. GROUP BY emits only groups that have rows, so every count is at least 1.
    ''' </summary>
    Public Function GetBedGender(ByVal bdcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conAppCmn As New OleDbConnection
        Dim cmdAppCmn As New OleDbCommand
        Dim dtAppCmn As New DataTable
        Dim Str As String = ""
        Try
            conAppCmn.ConnectionString = objAppSettings.GetConnectionString()
            conAppCmn.Open()
            cmdAppCmn.Connection = conAppCmn
            Str = "   SELECT COUNT (*) cnt, IPADMISS.PTC_SEX "
            Str = Str & "    FROM IPADMISS, BED "
            Str = Str & "   WHERE     IPADMISS.BD_CODE = BED.BD_CODE "
            Str = Str & "         AND IPADMISS.IPC_STATUS IS NULL "
            ' The subquery must yield at most one RM_CODE. More than one raises an error, which
            ' returns Nothing; none makes the comparison null, so the table is empty.
            Str = Str & "         AND BED.RM_CODE = (SELECT RM_CODE "
            Str = Str & "                              FROM BED "
            Str = Str & "                             WHERE BD_CODE = ?) "
            Str = Str & "GROUP BY IPADMISS.PTC_SEX "
            cmdAppCmn.CommandText = Str
            cmdAppCmn.Parameters.AddWithValue("?", If(bdcode, ""))
            Using ordr As OleDbDataReader = cmdAppCmn.ExecuteReader()
                dtAppCmn.Load(ordr)
            End Using
            ' Closes explicitly before returning; the connection is disposed in Finally as well.
            conAppCmn.Close()
            Return dtAppCmn

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdAppCmn.Dispose()
            conAppCmn.Dispose()
        End Try
    End Function
#End Region
End Class
