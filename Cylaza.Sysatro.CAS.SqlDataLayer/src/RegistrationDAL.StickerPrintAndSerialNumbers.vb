' Reads patient, visit and receipt rows for registration sticker printing and serial-number
' lookups, using Oracle SQL (DECODE, NVL, TO_CHAR) over OleDb. Every method follows one pattern:
' it opens its own connection from AppSettings.GetConnectionString, builds SQL with positional ?
' markers, binds values in marker order, loads the reader into a new DataTable and returns it. The
' methods share no state, so they can be called in any order. On failure each method logs through
' SaveTextToFile and rethrows a wrapped exception, and its Finally block disposes the command and
' connection.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.CoreComponents
Imports System.Reflection
Imports System.Web
Imports System.Data.OleDb
Partial Public Class RegistrationDAL
    ''' <summary>
    ''' Returns the sub-patients merged under main patient ptno with relation 'HB' in hospital
    ''' mhcode, each with name and a computed age/sex label; an empty table means no such links
    ''' exist.
    ''' </summary>
    Public Function OpRegistrationStickerPrintSubData(ByVal ptno As String, ByVal mhcode As String) As DataTable
        Dim objLog As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim dt As DataTable
        Dim strSql As String = ""
        dt = New DataTable
        Try

            ' A fresh connection is opened per call and disposed in Finally, so no connection
            ' outlives the method.
            conn.ConnectionString = objLog.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            strSql = " SELECT PATIENTMERGEDETL.PTC_SUBPTNO, PATIENT.PTC_PTNAME, "
            ' The age label uses the largest non-zero unit only, then appends sex: year 32 and sex
            ' 'F' gives "32Y/F"; year 0, month 5, sex 'M' gives "5M/M"; all three zero gives " M".
            ' Any sex value other than 'M', including NULL, yields 'F'.
            strSql += "        (DECODE ( "
            strSql += "             NVL (PATIENT.ptN_YEARAGE, 0), "
            strSql += "             0, DECODE ( "
            strSql += "                   NVL (PATIENT.ptN_MONTHAGE, 0), "
            strSql += "                   0, DECODE (NVL (PATIENT.ptN_DAYAGE, 0), "
            strSql += "                              0, ' ', "
            strSql += "                              TO_CHAR (PATIENT.ptN_DAYAGE) || 'D/'), "
            strSql += "                   TO_CHAR (PATIENT.ptN_MONTHAGE) || 'M/'), "
            strSql += "             TO_CHAR (PATIENT.ptN_YEARAGE) || 'Y/') "
            strSql += "          || DECODE (PATIENT.ptc_sex, 'M', 'M', 'F')) "
            strSql += "            Age "
            strSql += "  FROM patientmergedetl, PATIENT "
            ' OleDb ignores parameter names and binds by position, so the first AddWithValue fills
            ' PTC_MAINPTNO and the second fills MH_CODE.
            strSql += " WHERE     PATIENTMERGEDETL.PTC_MAINPTNO = ? "
            strSql += " and PATIENTMERGEDETL.PTC_SUBPTNO= PATIENT.PT_NO "
            strSql += "       AND PATIENTMERGEDETL.ptc_relation = 'HB' "
            strSql += "       AND PATIENTMERGEDETL.MH_CODE = ? "
            cmd.CommandText = strSql
            ' A null argument becomes an empty string; Oracle treats '' as NULL, so such a
            ' comparison matches no rows rather than failing.
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' Using closes the reader before Finally disposes the connection; DataTable.Load
            ' builds the columns from the reader's schema, including the alias Age.
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            ' The log message reads HttpContext.Current.Request.RawUrl, so this handler expects to
            ' run inside an ASP.NET request.
            objLog.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive a generic "Failed " exception; the database error is kept as
            ' InnerException.
            Throw New Exception("Failed ", ex)
        Finally
            ' Finally runs after both the Return and the Throw, so the connection is released on
            ' every path.
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient's header fields (name, registration date as day/month/four-digit year,
    ''' uppercased address lines, pin, phones, age label) joined with the department reached through
    ''' each visit's doctor and speciality. One row comes back per matching VISITDETL row.
    ''' </summary>
    Public Function OpRegistrationStickerPrint(ByVal ptno As String, ByVal mhcode As String) As DataTable
        Dim objLog As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim dt As DataTable
        Dim strSql As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = objLog.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            strSql = " SELECT PATIENT.PT_NO, "
            strSql += "       PATIENT.PTC_PTNAME,to_char(PATIENT.PTD_DATE,'dd/MM/yyyy') PTD_DATE, "
            strSql += "       UPPER(PATIENT.PTC_LOADD1) PTC_LOADD1, "
            strSql += "       UPPER(PATIENT.PTC_LOADD2) PTC_LOADD2, "
            strSql += "       UPPER(PATIENT.PTC_LOADD3) PTC_LOADD3, PATIENT.PTC_LOPIN,PATIENT.PTC_MOBILE,PATIENT.PTC_LOPHONE, "
            strSql += "        (DECODE ( "
            strSql += "             NVL (PATIENT.ptN_YEARAGE, 0), "
            strSql += "             0, DECODE ( "
            strSql += "                   NVL (PATIENT.ptN_MONTHAGE, 0), "
            strSql += "                   0, DECODE (NVL (PATIENT.ptN_DAYAGE, 0), "
            strSql += "                              0, ' ', "
            strSql += "                              TO_CHAR (PATIENT.ptN_DAYAGE) || 'D/'), "
            strSql += "                   TO_CHAR (PATIENT.ptN_MONTHAGE) || 'M/'), "
            strSql += "             TO_CHAR (PATIENT.ptN_YEARAGE) || 'Y/') "
            ' Same age/sex expression as in OpRegistrationStickerPrintSubData; a change to the
            ' format should be made in both queries.
            strSql += "          || DECODE (PATIENT.ptc_sex, 'M', 'M', 'F')) "
            strSql += "            Age, "
            strSql += "       DEPARTMENT.DP_CODE, "
            strSql += "       DEPARTMENT.DPC_DESC, "
            strSql += "       DEPARTMENT.DPC_ALIAS,DEPARTMENT.DPC_DPTYPE, "
            strSql += "       VISITDETL.VSD_DATE "
            strSql += "  FROM patient, department, doctor,visitdetl,SPECIALITY "
            ' The join chain is VISITDETL to DOCTOR by DO_CODE, DOCTOR to SPECIALITY by SP_CODE,
            ' SPECIALITY to DEPARTMENT by DP_CODE; a visit whose doctor lacks a speciality or
            ' department drops out.
            strSql += "  where VISITDETL.DO_CODE=DOCTOR.DO_CODE "
            strSql += "  and DOCTOR.SP_CODE = SPECIALITY.SP_CODE  "
            strSql += "  and   SPECIALITY.DP_CODE   = DEPARTMENT.DP_CODE "
            strSql += "  and VISITDETL.PT_NO=? "
            strSql += " and PATIENT.PT_NO=? "

            cmd.CommandText = strSql
            ' The query has two markers, VISITDETL.PT_NO and PATIENT.PT_NO, so ptno is bound twice
            ' in that order.
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objLog.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns RPC_SLNO and VSC_SLNO from VISITMAST for one hospital, counter, patient and visit
    ''' number, newest VSD_DATE first, so row 0 holds the latest match.
    ''' </summary>
    Public Function GetReceiptNoFromMast(ByVal ptno As String, ByVal mhcode As String, ByVal countercode As String, ByVal visitno As String) As DataTable
        Dim objLog As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim dt As DataTable
        Dim strSql As String = ""
        dt = New DataTable
        Try

            conn.ConnectionString = objLog.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            strSql = " select RPC_SLNO,VSC_SLNO"
            strSql += " FROM VISITMAST"
            strSql += " WHERE MH_CODE=? AND"
            strSql += " CN_CODE=? AND PT_NO=?  AND VS_NO=? ORDER BY  VSD_DATE DESC "

            cmd.CommandText = strSql
            ' Binding order mhcode, countercode, ptno, visitno must match MH_CODE, CN_CODE, PT_NO,
            ' VS_NO in the WHERE clause.
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.Parameters.AddWithValue("?", If(countercode, ""))
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            cmd.Parameters.AddWithValue("?", If(visitno, ""))

            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objLog.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns receipt number, unique serial and serial for every VISITMAST row of the patient in
    ''' the hospital, newest first, without filtering by counter or visit.
    ''' </summary>
    Public Function GetReceiptNoFromMastForRenewal(ByVal ptno As String, ByVal mhcode As String, ByVal countercode As String) As DataTable
        Dim objLog As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim dt As DataTable
        Dim strSql As String = ""
        dt = New DataTable
        Try

            conn.ConnectionString = objLog.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            strSql = " select RPC_SLNO,VSC_SLNOUNIQ,VSC_SLNO"
            strSql += " FROM VISITMAST"
            strSql += " WHERE MH_CODE=? AND"
            strSql += "  PT_NO=?  ORDER BY  VSD_DATE DESC "

            cmd.CommandText = strSql
            ' Two markers: MH_CODE then PT_NO.
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.Parameters.AddWithValue("?", If(ptno, ""))

            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objLog.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads visit serial numbers from VisitKey instead of VISITMAST; the hospital column there is
    ''' VSC_MHCODE.
    ''' </summary>
    Public Function GetVisitSerialNoFromVisitKey(ByVal ptno As String, ByVal mhcode As String) As DataTable
        Dim objLog As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim dt As DataTable
        Dim strSql As String = ""
        dt = New DataTable
        Try

            conn.ConnectionString = objLog.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            strSql = " select VSC_SLNO"
            strSql += " FROM VisitKey"
            strSql += " WHERE VSC_MHCODE=? AND"
            ' Ascending date order puts the earliest visit key in row 0, unlike the descending
            ' VISITMAST lookups above.
            strSql += " PT_NO=? ORDER BY VSD_DATE ASC"
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.Parameters.AddWithValue("?", If(ptno, ""))

            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objLog.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Looks up the VISITMAST row of a patient by visit serial VSC_SLNO within a hospital,
    ''' returning receipt number, unique serial and serial.
    ''' </summary>
    Public Function GetReceiptSerialNo(ByVal ptno As String, ByVal mhcode As String, ByVal countercode As String, ByVal vscslno As String) As DataTable
        Dim objLog As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim dt As DataTable
        Dim strSql As String = ""
        dt = New DataTable
        Try

            conn.ConnectionString = objLog.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            strSql = " select RPC_SLNO,VSC_SLNOUNIQ,VSC_SLNO"
            strSql += " FROM visitmast"
            strSql += " WHERE MH_CODE=?  AND"
            strSql += " VSC_SLNO=? AND PT_NO=?"
            cmd.CommandText = strSql
            ' Binding order mhcode, vscslno, ptno follows the WHERE clause, not the parameter list
            ' of the method.
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objLog.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same columns as GetReceiptSerialNo, but the row is matched on VS_NO, so callers pass a visit
    ''' number in the vscslno argument.
    ''' </summary>
    Public Function GetReceiptSerialNoForRenewalUpdate(ByVal ptno As String, ByVal mhcode As String, ByVal countercode As String, ByVal vscslno As String) As DataTable
        Dim objLog As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim dt As DataTable
        Dim strSql As String = ""
        dt = New DataTable
        Try

            conn.ConnectionString = objLog.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            strSql = " select RPC_SLNO,VSC_SLNOUNIQ,VSC_SLNO"
            strSql += " FROM visitmast"
            strSql += " WHERE MH_CODE=?  AND"
            strSql += " VS_NO =? AND PT_NO=?"
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' vscslno fills the VS_NO marker; the third marker takes ptno.
            cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            cmd.Parameters.AddWithValue("?", If(ptno, ""))

            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objLog.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ' Disposal mirrors the other methods, releasing the command and connection whether the
            ' query succeeded or threw.
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function
End Class
