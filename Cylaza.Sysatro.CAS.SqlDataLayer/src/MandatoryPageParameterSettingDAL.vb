' Reads and maintains department-level rules that tie web menu pages to checklist codes in
' DEPTDYNMANDAT, and checks whether the checklist entries those rules demand exist for a visit or
' an admission. SUBMENU and WEBMENU lookups supply the pages and their CMENU_UNIQUEID, which is
' the value stored in DDC_TYPE; CHECKLISTMASTER supplies the codes stored in DDC_CKCODE. The
' insert, status change and delete methods write those rules. ValidateViaCheckList reads them back
' against IPCHECKLISTMST, while ValidateMandatoryPages checks a single code against IPCHECKLISTMST
' or the discharge tables. Each method opens its own connection, so no connection or transaction
' is shared between calls; the only state kept between calls is the sClinicalUser field.
Imports System
Imports System.Data
Imports System.Web
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Sql
Imports System.Web.Mail
Imports System.IO
Imports System.Net.Mail
Imports Cylaza.Sysatro.CAS.Core
Imports System.Security.Cryptography

''' <summary>
''' Every public method follows one pattern: build an AppSettings, open a fresh OleDb connection
''' from its connection string, and run parameterised SQL. On any exception it logs the class name,
''' method name, message and current request URL through SaveTextToFile, then returns Nothing or
''' False. For the Boolean checks, False therefore means either "not found" or "failed", and only
''' the log tells them apart.
''' </summary>
Public Class MandatoryPageParameterSettingDAL

    ''' <summary>
    ''' Filled from AppSettings.GetClinicalUser by both validation methods and read by
    ''' ValidateMandatoryPages as a prefix for the discharge table names.
    ''' </summary>
    Dim sClinicalUser As String

    ''' <summary>
    ''' Replaces Nothing with an empty string so that every AddWithValue call receives an object;
    ''' any other value, including DBNull, passes through unchanged.
    ''' </summary>
    Private Shared Function ParamValue(ByVal value As Object) As Object
        If value Is Nothing Then Return ""
        Return value
    End Function

    ''' <summary>
    ''' Declared without an As clause, so the caller receives an Object that holds the DataTable or
    ''' Nothing. DEPTDYNMANDAT holds one row per page and checklist pair, and the checklist code is
    ''' not selected. DISTINCT therefore folds, for example, a page carrying three checklists into
    ''' one row, as long as the joined menu columns agree.
    ''' </summary>
    Public Function GetMandatoryPageListByDept(ByVal _DeptCode As String)
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strQuery As String = ""
        Dim strError As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            strQuery = " SELECT DISTINCT DEPTDYNMANDAT.DDC_TYPE AS PageWebMenuUniqueIdMandSet, "
            strQuery = strQuery + "                  DEPTDYNMANDAT.DDC_DPCODE AS DeptCode, "
            strQuery = strQuery + "                  webmenu.NSUBMENU_NAME AS PageLabel, "
            strQuery = strQuery + "                  webmenu.CMODULE AS MenuModuleId, "
            strQuery = strQuery + "                  webmenu.NSUBMENU_ID AS SubMenuId, "
            strQuery = strQuery + "                  SUBMENU.SUBMENU_NAME as SubMenuName, "
            ' DECODE maps module 'WE' to 'OP' and 'WI' to 'IP'; any other SUBMENU module yields
            ' null in SModule.
            strQuery = strQuery + "                  decode(SUBMENU.CMODULE,'WE','OP','WI','IP') as SModule "
            strQuery = strQuery + "    FROM DEPTDYNMANDAT, webmenu,submenu "
            ' Both sides are trimmed, so a DDC_TYPE and a CMENU_UNIQUEID that differ only by
            ' surrounding spaces still join.
            strQuery = strQuery + "   WHERE trim(DEPTDYNMANDAT.DDC_TYPE) = trim(webmenu.CMENU_UNIQUEID) "
            ' WEBMENU pages are tied to their SUBMENU entry through the shared main menu number
            ' and module, which is where SubMenuName and SModule come from.
            strQuery = strQuery + "   AND WEBMENU.NMAIN_MENU=SUBMENU.NMAIN_MENU "
            strQuery = strQuery + "   and WEBMENU.CMODULE =SUBMENU.CMODULE "
            strQuery = strQuery + " AND DEPTDYNMANDAT.DDC_DPCODE=? "
            strQuery = strQuery + "    ORDER BY   webmenu.NSUBMENU_NAME"
            ' OleDb binds parameters by position, not by name. The "?" name is ignored, and each
            ' value fills the next placeholder in the order it is added; here the only one is
            ' DDC_DPCODE.
            objCommand.Parameters.AddWithValue("?", ParamValue(_DeptCode))

            objCommand.CommandText = strQuery
            ' Load reads every row before the reader is disposed, so the returned table still
            ' holds its data after the connection is closed.
            Using oReader As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable.Load(oReader)
            End Using
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A Nothing result means the query failed, so callers must test for it before reading
            ' rows.
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns, as an Object, one row per checklist attached to one page in one department, ordered
    ''' by checklist name. The ddnSlno column is the key that ChangeMandatoryPageLockstate expects.
    ''' </summary>
    Public Function GetListOfPageSetAsMandatory(ByVal _MenuUniqId As String, ByVal _DeptCode As String)
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strQuery As String = ""
        Dim strError As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            strQuery = " SELECT "
            strQuery = strQuery + "       DEPTDYNMANDAT.DDN_SLNO as ddnSlno, "
            strQuery = strQuery + "       DEPTDYNMANDAT.DDC_TYPE as PageWebMenuUniqueIdMandSet, "

            strQuery = strQuery + "       CHECKLISTMASTER.CKL_NAME as ChkLstMenuName, "

            strQuery = strQuery + "       DEPTDYNMANDAT.DDC_DPCODE as DeptCode, "
            ' NVL reports a null status as 'N'.
            strQuery = strQuery + "       nvl(DEPTDYNMANDAT.DDC_STATUS,'N') as MandatoryStatus "
            strQuery = strQuery + "  FROM DEPTDYNMANDAT,CHECKLISTMASTER"
            ' This is an inner join, so rule rows whose checklist code has no CHECKLISTMASTER row
            ' are left out of the list.
            strQuery = strQuery + " WHERE     DEPTDYNMANDAT.DDC_CKCODE =CHECKLISTMASTER.CK_CODE"
            strQuery = strQuery + " AND DEPTDYNMANDAT.DDC_TYPE=? "
            strQuery = strQuery + " AND DEPTDYNMANDAT.DDC_DPCODE=? "
            strQuery = strQuery + "   ORDER BY    CHECKLISTMASTER.CKL_NAME"
            ' The first value fills DDC_TYPE and the second fills DDC_DPCODE. Swapping these two
            ' calls would silently swap the filters rather than raise an error.
            objCommand.Parameters.AddWithValue("?", ParamValue(_MenuUniqId))
            objCommand.Parameters.AddWithValue("?", ParamValue(_DeptCode))

            objCommand.CommandText = strQuery
            Using oReader As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable.Load(oReader)
            End Using
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the submenus of one module ordered by name, optionally narrowed to names that contain
    ''' a search word regardless of case.
    ''' </summary>
    Public Function GetSubMenuList(ByVal _Module As String, Optional ByVal _word As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strQuery As String = ""
        Dim strError As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            strQuery = " SELECT SUBMENU.CMODULE, "

            strQuery = strQuery + "       SUBMENU.NMAIN_MENU, "
            strQuery = strQuery + "       SUBMENU.SUBMENU_NAME, "
            strQuery = strQuery + "       SUBMENU.NMENU_ORDER, "
            strQuery = strQuery + "       SUBMENU.ENTRY_REPORT, "
            strQuery = strQuery + "       SUBMENU.EDATE, "
            strQuery = strQuery + "       SUBMENU.CMENU_TYPE "
            strQuery = strQuery + "  FROM SUBMENU "
            strQuery = strQuery + "  WHERE CMODULE=? "
            ' The module value is bound before the optional clause is appended, which keeps the
            ' binding order equal to the order of the placeholders.
            objCommand.Parameters.AddWithValue("?", ParamValue(_Module))
            ' Trim is used only to decide whether to filter: a blank word skips the clause, while
            ' a non-blank word is bound untrimmed. Passing Nothing explicitly makes Trim throw, so
            ' the method logs and returns Nothing.
            If Not String.IsNullOrEmpty(_word.Trim()) Then
                ' Both sides are uppercased, so "lab" becomes the pattern '%LAB%' and matches "Lab
                ' Orders" as well as "Collab". A % or _ inside the word acts as a wildcard.
                strQuery = strQuery + "  AND UPPER(SUBMENU_NAME) LIKE '%' || ? || '%'"
                objCommand.Parameters.AddWithValue("?", _word.ToUpper)
            End If
            ' ORDER BY is appended after the optional filter because it must follow the whole
            ' WHERE clause.
            strQuery = strQuery + "  ORDER BY SUBMENU_NAME"

            objCommand.CommandText = strQuery
            Using oReader As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable.Load(oReader)
            End Using
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The _SubMenuId value is compared with WEBMENU.NMAIN_MENU, so it takes a main menu number
    ''' such as one returned by GetSubMenuList. Results are pages of that module and menu, ordered
    ''' by name, optionally filtered by a case-insensitive contains search.
    ''' </summary>
    Public Function GetWebMenuList(ByVal _Module As String, ByVal _SubMenuId As String, Optional ByVal _Word As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strQuery As String = ""
        Dim strError As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            strQuery = " SELECT WEBMENU.CMODULE, "
            strQuery = strQuery + "       WEBMENU.NMAIN_MENU, "
            strQuery = strQuery + "       WEBMENU.NSUBMENU_ID, "
            strQuery = strQuery + "       WEBMENU.NSUBMENU_NAME, "
            strQuery = strQuery + "       WEBMENU.CMENU_URL, "
            strQuery = strQuery + "       WEBMENU.NMENU_ORDER, "
            strQuery = strQuery + "       WEBMENU.EDATE, "
            strQuery = strQuery + "       WEBMENU.RPT_NAME, "
            strQuery = strQuery + "       WEBMENU.CMENU_UNIQUEID "
            strQuery = strQuery + "  FROM WEBMENU "
            strQuery = strQuery + "  WHERE CMODULE=? "
            strQuery = strQuery + "  AND NMAIN_MENU=? "
            ' Only pages that have a CMENU_UNIQUEID are listed, since that id is what a rule
            ' stores in DDC_TYPE.
            strQuery = strQuery + "  AND WEBMENU.CMENU_UNIQUEID IS NOT NULL"
            ' There are up to three placeholders, bound in this order: module, main menu number,
            ' and then the search word when one is given.
            objCommand.Parameters.AddWithValue("?", ParamValue(_Module))
            objCommand.Parameters.AddWithValue("?", ParamValue(_SubMenuId))
            ' This works like the search in GetSubMenuList but runs on NSUBMENU_NAME; the word is
            ' bound untrimmed and uppercased.
            If Not String.IsNullOrEmpty(_Word.Trim()) Then
                strQuery = strQuery + "  AND UPPER(NSUBMENU_NAME) LIKE '%' || ? || '%'"
                objCommand.Parameters.AddWithValue("?", _Word.ToUpper)
            End If
            strQuery = strQuery + "  ORDER BY NSUBMENU_NAME"

            objCommand.CommandText = strQuery
            Using oReader As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable.Load(oReader)
            End Using
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Adds one active rule row with the next serial number and writes that serial back into the
    ''' DTO's DdnSlNo, where the caller can read it. Returns True only after the commit succeeds.
    ''' </summary>
    Public Function InsertNewMandatoryPageLock(ByVal MandatorySettDto As MandatoryPageParameterSettingDto) As Boolean

        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strMaxUniqueNo As String = ""
        Dim strQuery As String = ""
        Dim strError As String = ""
        strMaxUniqueNo = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            ' The table lock is held until commit, so concurrent inserts take their serials in turn.
            objCommand.Transaction = objConnection.BeginTransaction()
            ' The lock has to run on this transaction's command after BeginTransaction and before
            ' the MAX read below. Placing it after the read would let another insert read the same
            ' maximum.
            objCommand.CommandText = "LOCK TABLE DEPTDYNMANDAT IN EXCLUSIVE MODE"
            objCommand.ExecuteNonQuery()

            ' MAX is null on an empty table, so NVL yields 1 for the first row. Otherwise the next
            ' serial is the current maximum plus one, for example 41 becomes 42.
            strQuery = "select nvl(max(DDN_SLNO)+1,'1') as nxtDdnSlno from DEPTDYNMANDAT"
            objCommand.CommandText = strQuery
            strMaxUniqueNo = CStr(objCommand.ExecuteScalar())     'UniqueNo
            ' Val reads the leading number, and the "00#" format pads it to at least three digits:
            ' 1 gives "001", 42 gives "042", and 1234 stays "1234". This padded text is what gets
            ' inserted.
            MandatorySettDto.DdnSlNo = Format(Val(strMaxUniqueNo), "00#")
            strQuery = " INSERT INTO DEPTDYNMANDAT (DDN_SLNO, "
            strQuery = strQuery + "                           DDC_CKCODE, "
            strQuery = strQuery + "                           DDC_DPCODE, "
            strQuery = strQuery + "                           DDC_TYPE, "
            strQuery = strQuery + "                           DDC_STATUS) "
            strQuery = strQuery + "     VALUES (?, "
            strQuery = strQuery + "             ?,"
            strQuery = strQuery + "             ?, "
            strQuery = strQuery + "             ?, "
            strQuery = strQuery + "             'Y') "
            ' The command has already run the lock and MAX statements. Clearing the parameters
            ' first guarantees that only the four values below are bound.
            objCommand.Parameters.Clear()
            ' The values are bound as DdnSlNo, DdcCkCode, DdcDpCode and DdcType, matching the
            ' column list. DDC_STATUS is the literal 'Y', so a new rule starts active.
            objCommand.Parameters.AddWithValue("?", ParamValue(MandatorySettDto.DdnSlNo))
            objCommand.Parameters.AddWithValue("?", ParamValue(MandatorySettDto.DdcCkCode))
            objCommand.Parameters.AddWithValue("?", ParamValue(MandatorySettDto.DdcDpCode))
            objCommand.Parameters.AddWithValue("?", ParamValue(MandatorySettDto.DdcType))
            objCommand.CommandText = strQuery
            objCommand.ExecuteNonQuery()
            ' The commit writes the row and releases the table lock. If any earlier step throws,
            ' the commit is never reached and the catch returns False.
            objCommand.Transaction.Commit()
            objConnection.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Sets DDC_STATUS on the single row whose DDN_SLNO matches the DTO, writing DdcStatus as
    ''' given. ValidateViaCheckList treats only 'Y' as active. The affected-row count is discarded,
    ''' so True is returned even when no row matched.
    ''' </summary>
    Public Function ChangeMandatoryPageLockstate(ByVal MandatorySettDto As MandatoryPageParameterSettingDto) As Boolean

        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strQuery As String = ""
        Dim strError As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            strQuery = "UPDATE DEPTDYNMANDAT SET"
            strQuery = strQuery + " DDC_STATUS=?"       'DdcStatus
            strQuery = strQuery + " WHERE DDN_SLNO=?"
            ' The status is bound first and the serial second, in the same order as SET and then
            ' WHERE in the statement.
            objCommand.Parameters.AddWithValue("?", ParamValue(MandatorySettDto.DdcStatus))
            objCommand.Parameters.AddWithValue("?", ParamValue(MandatorySettDto.DdnSlNo))
            objCommand.CommandText = strQuery
            objCommand.ExecuteNonQuery()
            objConnection.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes every rule row for the DTO's page and department, which removes all checklists
    ''' attached to that page there, not just one. DdnSlNo and DdcCkCode on the DTO are not read.
    ''' Returns True even when nothing was deleted.
    ''' </summary>
    Public Function DelMandatoryPageLock(ByVal MandatorySettDto As MandatoryPageParameterSettingDto) As Boolean

        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strQuery As String = ""
        Dim strError As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            strQuery = "DELETE FROM  DEPTDYNMANDAT "
            strQuery = strQuery + " WHERE DDC_TYPE=?"   'DdcType
            strQuery = strQuery + " AND DDC_DPCODE=?" 'DdcDpCode
            objCommand.Parameters.AddWithValue("?", ParamValue(MandatorySettDto.DdcType))
            objCommand.Parameters.AddWithValue("?", ParamValue(MandatorySettDto.DdcDpCode))
            objCommand.CommandText = strQuery
            objCommand.ExecuteNonQuery()
            objConnection.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Works in two steps. It first resolves the NSUBMENU_ID in _MenuIdFor to its CMENU_UNIQUEID.
    ''' It then looks for a rule row with that id, DeptId and checklist code _MenuIdTo. DDC_STATUS
    ''' is not filtered, so a rule with status 'N' still returns True.
    ''' </summary>
    Public Function CheckIfMandatoryParameterSet(ByVal _MenuIdFor As String, ByVal DeptId As String, ByVal _MenuIdTo As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strQuery As String = ""
        Dim strMenuUniqueid = ""
        Dim strError As String = ""
        strMenuUniqueid = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection


            strQuery = "SELECT CMENU_UNIQUEID FROM WEBMENU WHERE NSUBMENU_ID=?"
            objCommand.Parameters.AddWithValue("?", ParamValue(_MenuIdFor))
            objCommand.CommandText = strQuery
            ' ExecuteScalar returns the first column of the first row, or Nothing when no row
            ' matches.
            strMenuUniqueid = CStr(objCommand.ExecuteScalar())

            ' With no WEBMENU row, the method returns False without running the second query. A
            ' null CMENU_UNIQUEID makes CStr on DBNull throw instead, which the catch also turns
            ' into False.
            If IsNothing(strMenuUniqueid) Then
                Return False
            End If

            strQuery = " SELECT "
            strQuery = strQuery + "       DEPTDYNMANDAT.DDN_SLNO as ddnSlno, "
            strQuery = strQuery + "       DEPTDYNMANDAT.DDC_CKCODE as PageWebMenuUniqueIdMandSet, "
            strQuery = strQuery + "       DEPTDYNMANDAT.DDC_DPCODE as DeptCode, "
            strQuery = strQuery + "       nvl(DEPTDYNMANDAT.DDC_STATUS,'N') as MandatoryStatus "
            strQuery = strQuery + "  FROM DEPTDYNMANDAT "
            strQuery = strQuery + " WHERE DEPTDYNMANDAT.DDC_TYPE=? "
            strQuery = strQuery + " AND DEPTDYNMANDAT.DDC_DPCODE=? "
            strQuery = strQuery + " AND DEPTDYNMANDAT.DDC_CKCODE=? "
            ' The command is reused, so the earlier NSUBMENU_ID parameter must be cleared.
            ' Otherwise it would remain first and shift every binding by one.
            objCommand.Parameters.Clear()
            objCommand.Parameters.AddWithValue("?", ParamValue(strMenuUniqueid))
            objCommand.Parameters.AddWithValue("?", ParamValue(DeptId))
            objCommand.Parameters.AddWithValue("?", ParamValue(_MenuIdTo))

            objCommand.CommandText = strQuery
            Using oReader As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable.Load(oReader)
            End Using
            objConnection.Close()

            ' Any matching row counts, whatever its status; the selected columns are not
            ' inspected.
            If objDataTable.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the CMENU_UNIQUEID of the WEBMENU row with this NSUBMENU_ID. The result is Nothing
    ''' when no row matches or the query fails. If several rows match, the id comes from whichever
    ''' row the database returns first.
    ''' </summary>
    Public Function GetUniqueMenuId(ByVal _MenuId As String) As String
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strQuery As String = ""
        Dim strMenuUniqueid = ""
        strMenuUniqueid = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            strQuery = "SELECT CMENU_UNIQUEID FROM WEBMENU WHERE NSUBMENU_ID=?"
            objCommand.Parameters.AddWithValue("?", ParamValue(_MenuId))
            objCommand.CommandText = strQuery
            strMenuUniqueid = CStr(objCommand.ExecuteScalar())
            Return strMenuUniqueid
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a comma-separated list of the names of active checklists that are required for the
    ''' page in the doctor's department but have no IPCHECKLISTMST entry for the given visit or
    ''' admission. An empty string means either nothing is missing or no rule applies; Nothing means
    ''' the lookup failed.
    ''' </summary>
    Public Function ValidateViaCheckList(ByVal IpVscNo As String, ByVal doCode As String, ByVal PgMenuId As String, ByVal OpIp As String) As String
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim objDataTable2 As New DataTable
        Dim objDataTable3 As New DataTable
        Dim vscSlno As Integer = 0
        Dim filterstring As String = ""
        Dim strQuery As String = ""
        Dim strMenuUniqueid = ""
        strMenuUniqueid = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            objCommand.Connection = objConnection
            strQuery = "SELECT CMENU_UNIQUEID FROM WEBMENU WHERE NSUBMENU_ID=?"
            objCommand.Parameters.AddWithValue("?", ParamValue(PgMenuId))
            objCommand.CommandText = strQuery
            objCommand.CommandText = strQuery
            ' The id is read into a table, rather than through ExecuteScalar, so that a null value
            ' can be tested with IsDBNull.
            Using oReader3 As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable.Load(oReader3)
            End Using
            ' Rows(0) assumes a WEBMENU row exists; with none, the indexing throws and the method
            ' returns Nothing. A null id returns an empty string, so the page is treated as having
            ' no checks.
            If Not IsDBNull(objDataTable.Rows(0)("CMENU_UNIQUEID")) Then
                strMenuUniqueid = CStr(objDataTable.Rows(0)("CMENU_UNIQUEID"))
            Else
                Return ""
            End If
            ' The doctor's department is found through DOCTOR.SP_CODE and SPECIALITY.DP_CODE and
            ' matched to DDC_DPCODE. Only rules with status 'Y' are returned.
            strQuery = "select DEPTDYNmandat.DDC_CKCODE,CHECKLISTMASTER.CKL_NAME as ChkLstPage"
            strQuery = strQuery + " from  DEPTDYNmandat,SPECIALITY,DOCTOR,CHECKLISTMASTER"
            strQuery = strQuery + " where DOCTOR.SP_CODE=SPECIALITY.SP_CODE"
            strQuery = strQuery + " AND DEPTDYNmandat.DDC_DPCODE=SPECIALITY.DP_CODE "
            strQuery = strQuery + " AND CHECKLISTMASTER.CK_CODE=DEPTDYNmandat.DDC_CKCODE"
            strQuery = strQuery + " AND DOCTOR.DO_CODE=?"
            strQuery = strQuery + " AND DEPTDYNmandat.DDC_STATUS='Y'"
            strQuery = strQuery + " AND DEPTDYNmandat.DDC_TYPE=?"
            ' The doctor code is bound before the unique id, following the order of DO_CODE and
            ' DDC_TYPE in the statement.
            objCommand.Parameters.Clear()
            objCommand.Parameters.AddWithValue("?", ParamValue(doCode))
            objCommand.Parameters.AddWithValue("?", ParamValue(strMenuUniqueid))

            objCommand.CommandText = strQuery
            Using oReader As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable2.Load(oReader)
            End Using
            If objDataTable2.Rows.Count > 0 Then
                For Each row As DataRow In objDataTable2.Rows

                    ' A fresh table is created for each rule, so rows found for an earlier
                    ' checklist cannot inflate this checklist's count.
                    objDataTable3 = New DataTable
                    strQuery = "    SELECT IPCHECKLISTMST.ICN_SLNO,  "
                    strQuery = strQuery + "       IPCHECKLISTMST.PT_NO,  "
                    strQuery = strQuery + "       IPCHECKLISTMST.IP_NO ,  "
                    strQuery = strQuery + "       IPCHECKLISTMST.CK_CODE,  "
                    strQuery = strQuery + "       IPCHECKLISTMST.ICD_ENTDATE,  "
                    strQuery = strQuery + "       IPCHECKLISTMST.ICC_USCODE,  "
                    strQuery = strQuery + "       IPCHECKLISTMST.ICD_EDTDATE,  "
                    strQuery = strQuery + "       IPCHECKLISTMST.VSC_SLNO "
                    strQuery = strQuery + "  FROM IPCHECKLISTMST "
                    strQuery = strQuery + "  WHERE IPCHECKLISTMST.CK_CODE=? "
                    ' "OP" matches IpVscNo against VSC_SLNO. Any other value, including "IP",
                    ' matches it against IP_NO.
                    If OpIp = "OP" Then
                        strQuery = strQuery + "  AND IPCHECKLISTMST.VSC_SLNO=? "
                    Else
                        strQuery = strQuery + "  AND IPCHECKLISTMST.IP_NO=? "
                    End If
                    objCommand.Parameters.Clear()
                    objCommand.Parameters.AddWithValue("?", ParamValue(row("DDC_CKCODE")))
                    objCommand.Parameters.AddWithValue("?", ParamValue(IpVscNo))
                    objCommand.CommandText = strQuery
                    Using oReader2 As OleDbDataReader = objCommand.ExecuteReader()
                        objDataTable3.Load(oReader2)
                    End Using
                    ' A checklist counts as missing when it has no entry. For example, if
                    ' "Consent" and "Allergy" are required and only Consent is recorded, the
                    ' result is "Allergy"; if neither is recorded, it is "Consent, Allergy".
                    If objDataTable3.Rows.Count = 0 Then
                        If filterstring.Trim.Length = 0 Then
                            filterstring = row("ChkLstPage")
                        Else
                            filterstring = filterstring & ", " & row("ChkLstPage")
                        End If
                    End If

                Next
                Return filterstring
            Else
                Return ""
            End If

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns, as an Object, the active ('Y') checklists whose name contains _Word regardless of
    ''' case. CK_CODE is exposed as CkCode, which is the value a rule stores in DDC_CKCODE. _Word
    ''' does not go through ParamValue, so Nothing makes ToUpper throw and the method returns
    ''' Nothing.
    ''' </summary>
    Public Function GetCheckListMastList(ByVal _Word As String)
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strQuery As String = ""
        Dim strError As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            strQuery = " SELECT CHECKLISTMASTER.CK_CODE As CkCode, "
            strQuery = strQuery + "       CHECKLISTMASTER.CKL_NAME as CkLstPageName, "
            strQuery = strQuery + "       CHECKLISTMASTER.US_CODE, "
            strQuery = strQuery + "       CHECKLISTMASTER.CKL_STATUS, "
            strQuery = strQuery + "       CHECKLISTMASTER.CKL_EDDATE, "
            strQuery = strQuery + "       CHECKLISTMASTER.CKC_TYPE, "
            strQuery = strQuery + "       CHECKLISTMASTER.CKC_SINGLEENTRY "
            strQuery = strQuery + "  FROM CHECKLISTMASTER "
            strQuery = strQuery + "   WHERE CHECKLISTMASTER.CKL_STATUS='Y' "
            ' The bound word is uppercased in the ToUpper call below to match UPPER on the column.
            ' Any % or _ in it acts as a wildcard.
            strQuery = strQuery + "   AND upper(CHECKLISTMASTER.CKL_NAME) like '%' || ? || '%' "
            objCommand.Parameters.AddWithValue("?", _Word.ToUpper())

            objCommand.CommandText = strQuery
            Using oReader As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable.Load(oReader)
            End Using
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when at least one record for ckCode exists. "DIAG" checks discharge diagnoses
    ''' and "PRESC" checks discharge medicines, and both use ipOpNo as the inpatient number whatever
    ''' OpIp says. Any other code is looked up in IPCHECKLISTMST by visit or admission number.
    ''' </summary>
    Public Function ValidateMandatoryPages(ByVal ckCode As String, ByVal ipOpNo As String, ByVal OpIp As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim vscSlno As Integer = 0
        Dim strQuery As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            objCommand.Connection = objConnection

            If ckCode = "DIAG" Then
                ' sClinicalUser is placed directly before the table name with no separator added,
                ' so any qualifier it carries must end in its own separator.
                strQuery = "select *  from " & sClinicalUser & "discharge_diagnosis where ipno=?"
                objCommand.Parameters.AddWithValue("?", ParamValue(ipOpNo))
            ElseIf ckCode = "PRESC" Then
                strQuery = "select * from "
                strQuery = strQuery + " " & sClinicalUser & "DISCHARGEMEDICINE,"
                strQuery = strQuery + " " & sClinicalUser & "DISCHARGESUMMARY"
                strQuery = strQuery + " where"
                ' Only medicine rows linked by ds_slno to a summary are counted, filtered by the
                ' inpatient number.
                strQuery = strQuery + " " & sClinicalUser & "DISCHARGEMEDICINE.ds_slno = " & sClinicalUser & "DISCHARGESUMMARY.ds_slno"
                strQuery = strQuery + " and ip_no=?"
                objCommand.Parameters.AddWithValue("?", ParamValue(ipOpNo))
            Else
                strQuery = "    SELECT IPCHECKLISTMST.ICN_SLNO,  "
                strQuery = strQuery + "       IPCHECKLISTMST.PT_NO,  "
                strQuery = strQuery + "       IPCHECKLISTMST.IP_NO ,  "
                strQuery = strQuery + "       IPCHECKLISTMST.CK_CODE,  "
                strQuery = strQuery + "       IPCHECKLISTMST.ICD_ENTDATE,  "
                strQuery = strQuery + "       IPCHECKLISTMST.ICC_USCODE,  "
                strQuery = strQuery + "       IPCHECKLISTMST.ICD_EDTDATE,  "
                strQuery = strQuery + "       IPCHECKLISTMST.VSC_SLNO "
                strQuery = strQuery + "  FROM IPCHECKLISTMST "
                strQuery = strQuery + "  WHERE IPCHECKLISTMST.CK_CODE=? "
                ' As in ValidateViaCheckList, "OP" filters on VSC_SLNO and any other value filters
                ' on IP_NO.
                If OpIp = "OP" Then
                    strQuery = strQuery + "  AND IPCHECKLISTMST.VSC_SLNO=? "
                Else
                    strQuery = strQuery + "  AND IPCHECKLISTMST.IP_NO=? "
                End If
                ' ckCode is bound before ipOpNo, following the order of CK_CODE and then the
                ' number column.
                objCommand.Parameters.AddWithValue("?", ParamValue(ckCode))
                objCommand.Parameters.AddWithValue("?", ParamValue(ipOpNo))
            End If
            objCommand.CommandText = strQuery
            Using oReader As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable.Load(oReader)
            End Using

            ' Only the existence of a row is checked; the loaded columns are not inspected.
            If objDataTable.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing converts to False in a Boolean function, so a failure reads the same as "no
            ' record found".
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function


End Class
