' Reads and edits the EMR_DATAMAST rows that define dynamically generated pages. Each page type
' (EDN_TYPE) owns a tree of control rows, linked through EDN_PARENTSLNO and ordered among siblings
' by EDN_ORDER, plus a marker row whose EDC_DESC is 'PageStartFor_' followed by the type; that row
' holds the page-wide style, script and parent form. Every method opens its own OLE DB connection
' from AppSettings, puts the GetClinicalUser prefix in front of table names, and disposes the
' command and connection in Finally. Methods that write work inside one transaction, committing at
' the end and rolling back in the catch. Errors are logged and answered with a fallback value
' instead of being thrown. AddControl, MoveControlUp, MoveControlDown and RemoveControl maintain
' sibling orders numbered from 1, and ImportForm copies a whole page under a new type and
' registers it in SUBMENU, WEBMENU and templatemast.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web

''' <summary>
''' Has no fields, so an instance carries no state between calls. Each call builds its own
''' AppSettings, connection and command, and one instance can be reused freely.
''' </summary>
Public Class EMRIPDynamicPageGenerationMasterDAL

    ''' <summary>
    ''' Returns every row of one page type in tree order, with a LEVEL column giving each row's
    ''' depth. The caller can render the hierarchy by walking the rows top to bottom, without
    ''' rebuilding parent links itself. Returns Nothing if anything fails.
    ''' </summary>
    Public Function GenerateTreeForType(_Type As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _dtmenu As New DataTable
        Dim _sqlcmd As OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        _sqlcmd = New OleDb.OleDbCommand
        _dtmenu = New DataTable
        Dim _clinicalUser As String
        Dim Strsql As String = ""
        Try
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            Strsql = " SELECT ROWNUM,"
            Strsql = Strsql & " EDN_SLNO,"
            Strsql = Strsql & " EDC_DESC,"
            Strsql = Strsql & " EDN_TYPE,"
            Strsql = Strsql & " EDN_ACTIVE,"
            Strsql = Strsql & " EDD_DATE,"
            Strsql = Strsql & " EDC_USERCODE,"
            Strsql = Strsql & " EDN_ORDER,"
            Strsql = Strsql & " EDC_REPKEY,"
            Strsql = Strsql & " EDN_PARENTSLNO,  "
            Strsql = Strsql & " EDC_CONTROLTYPE, "
            Strsql = Strsql & " EDC_CONTROLDATA,EDC_CONTROLSTYLE,EDC_CONTROLSCRIPT,EDN_PARENTFORM, "
            ' LEVEL is the hierarchical-query depth: 1 for a root row, 2 for its children, and so
            ' on.
            Strsql = Strsql & " LEVEL, "
            ' NVL turns a missing mandatory flag into 'N', so readers of this column never see
            ' null.
            Strsql = Strsql & " NVL(EMR_DATAMAST.EDC_MANDATORY,'N') EDC_MANDATORY,EMC_TYPE "

            ' The GetClinicalUser prefix is joined directly to the table name with nothing in
            ' between, so it must already end with whatever separator the name needs. The same
            ' joining is used in every query below.
            Strsql = Strsql & " FROM " & _clinicalUser & "EMR_DATAMAST "
            Strsql = Strsql & " WHERE EDN_TYPE = ?"
            ' Appending "" turns a Nothing argument into an empty string, so the positional
            ' parameter always has a value. The same idiom recurs throughout the class.
            _sqlcmd.Parameters.AddWithValue("EdnType", _Type & "")
            ' START WITH makes parentless rows the roots. CONNECT BY PRIOR then walks from each
            ' row to the rows that name it as parent. ORDER SIBLINGS BY keeps the depth-first
            ' output but sorts children of one parent by EDN_ORDER. Example: root A with children
            ' C (order 2) and B (order 1) comes out as A, B, C, with LEVEL 1, 2, 2.
            Strsql = Strsql & " START WITH EMR_DATAMAST.EDN_PARENTSLNO IS NULL "
            Strsql = Strsql & " CONNECT BY PRIOR EDN_SLNO = "
            Strsql = Strsql & " EDN_PARENTSLNO "
            Strsql = Strsql & " ORDER SIBLINGS BY EDN_ORDER"
            _sqlcmd.CommandText = Strsql
            ' Load drains the reader into the table. The Using block closes the reader before the
            ' connection is closed.
            Using _sqlreader As OleDb.OleDbDataReader = _sqlcmd.ExecuteReader
                _dtmenu.Load(_sqlreader)
            End Using

            _sqlcon.Close()
            Return _dtmenu
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request, so these methods expect to run while
            ' a web request is being served. The same log call ends every method.
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure gives Nothing rather than an empty table, so callers can tell "no rows"
            ' from "query failed".
            Return Nothing
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Proposes the next page type as one more than the highest EDN_TYPE of any page, or 1 when the
    ''' table is empty. Example: types 1 to 12 exist, so the result is 13. Nothing is inserted here,
    ''' so the number is only taken once a row carrying it is written.
    ''' </summary>
    Public Function GetNewTypeIdForMasterPage() As String
        Dim _AppSettings As New AppSettings
        Dim _dtmenu As New DataTable
        Dim _sqlcmd As OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        _sqlcmd = New OleDb.OleDbCommand
        _dtmenu = New DataTable
        Dim _clinicalUser As String
        Dim Strsql As String = ""
        Dim _NewType As String
        Try
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon

            Strsql = "SELECT nvl(MAX(EDN_TYPE)+1,'1') " & " FROM " & _clinicalUser & "emr_datamast "
            _sqlcmd.CommandText = Strsql


            ' ExecuteScalar returns an Object, which is converted to String on assignment. An
            ' empty table still yields the NVL default of '1'.
            _NewType = _sqlcmd.ExecuteScalar
            Return _NewType

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failure gives an empty string instead of a type number.
            Return ""
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    Public Function GetMasterPageList(Optional _Type As String = "", Optional IP As Boolean = False, Optional _Other As Boolean = False) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _dtmenu As New DataTable
        Dim _sqlcmd As OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        _sqlcmd = New OleDb.OleDbCommand
        _dtmenu = New DataTable
        Dim _clinicalUser As String
        Dim Strsql As String = ""
        Try
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            ' The aliases PageType and PageLabel are the column names callers read from the
            ' returned table.
            Strsql = " SELECT DISTINCT EDN_TYPE as PageType, EDC_REPKEY as PageLabel"
            Strsql = Strsql & "    FROM " & _clinicalUser & "emr_datamast "
            ' Only rows with a label and no control type are taken. These are the page-level rows
            ' rather than the controls on the page.
            Strsql = Strsql & "    where EDC_REPKEY is not null"
            Strsql = Strsql & "    AND EDC_CONTROLTYPE is null"
            ' The type filter is added only for a non-empty _Type. Its ? is the only placeholder,
            ' so the single parameter lines up with it.
            If String.IsNullOrEmpty(_Type) = False Then
                Strsql = Strsql & " AND EDN_TYPE=?"
                _sqlcmd.Parameters.AddWithValue("EdnType", _Type)
            End If
            ' IP takes priority over _Other. Example: IP=True and _Other=True still filters on
            ' 'I', and both False falls through to 'O'.
            If (IP = True) Then
                Strsql = Strsql & " AND EMC_TYPE='I'"
            ElseIf (_Other = True) Then
                Strsql = Strsql & " AND EMC_TYPE='R'"
            Else
                Strsql = Strsql & " AND EMC_TYPE='O'"
            End If

            Strsql = Strsql & " GROUP BY EDN_TYPE, EDC_REPKEY "
            Strsql = Strsql & " ORDER BY EDC_REPKEY "
            _sqlcmd.CommandText = Strsql
            Using _sqlreader As OleDb.OleDbDataReader = _sqlcmd.ExecuteReader
                _dtmenu.Load(_sqlreader)
            End Using

            _sqlcon.Close()
            Return _dtmenu
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the controls of the DTO's page type. When EdnParentTSlno is set, only the direct
    ''' children of that parent are returned. Columns are aliased to ednslno and CntrlLabel for the
    ''' caller.
    ''' </summary>
    Public Function GetAllControl(_EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _dtmenu As New DataTable
        Dim _sqlcmd As OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        _sqlcmd = New OleDb.OleDbCommand
        _dtmenu = New DataTable
        Dim _clinicalUser As String
        Dim Strsql As String = ""
        Try
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            Strsql = " SELECT EMR_DATAMAST.EDN_SLNO as ednslno, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_DESC as CntrlLabel, "
            Strsql = Strsql & "       EMR_DATAMAST.EDN_TYPE, "
            Strsql = Strsql & "       EMR_DATAMAST.EDN_ACTIVE, "
            Strsql = Strsql & "       EMR_DATAMAST.EDD_DATE, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_USERCODE, "
            Strsql = Strsql & "       EMR_DATAMAST.EDN_ORDER, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_REPKEY, "
            Strsql = Strsql & "       EMR_DATAMAST.EDN_PARENTSLNO, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_CONTROLTYPE, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_CONTROLDATA, "
            Strsql = Strsql & "       NVL(EMR_DATAMAST.EDC_MANDATORY,'N') EDC_MANDATORY, "
            Strsql = Strsql & "       EMR_DATAMAST.EDN_TEMPLATESLNO "

            Strsql = Strsql & "  FROM " & _clinicalUser & "EMR_DATAMAST "
            Strsql = Strsql & "  WHERE  EMR_DATAMAST.EDN_TYPE=?"
            _sqlcmd.Parameters.AddWithValue("EdnType", _EMRIPdynMasterDto.EdnType & "")
            ' An empty EdnParentTSlno adds no parent condition at all, so controls at every depth
            ' of the type are returned. RemoveControl treats the same empty value as "parent IS
            ' NULL" instead.
            If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnParentTSlno) = False Then
                Strsql = Strsql & "  AND  EMR_DATAMAST.EDN_PARENTSLNO=?"
                _sqlcmd.Parameters.AddWithValue("ParentSlno", _EMRIPdynMasterDto.EdnParentTSlno)
            End If
            _sqlcmd.CommandText = Strsql
            Using _sqlreader As OleDb.OleDbDataReader = _sqlcmd.ExecuteReader
                _dtmenu.Load(_sqlreader)
            End Using

            _sqlcon.Close()
            Return _dtmenu
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Inserts one control under the DTO's type and parent. It picks a new EDN_SLNO and an
    ''' EDN_ORDER, either appending after the last sibling or placing the row relative to the
    ''' sibling in SelId, and shifts the later siblings. All statements share one transaction, and
    ''' the chosen EdnSlno and EdnOrder are written back onto the DTO.
    ''' </summary>
    Public Function AddControl(_EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As Boolean
        Dim _transaction As OleDb.OleDbTransaction
        Dim _sqlcmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        Dim _AppSettings As New AppSettings
        Try
            Dim _clinicalUser, Strsql As String
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            _transaction = _sqlcon.BeginTransaction
            _sqlcmd.Transaction = _transaction

            ' The new serial number is one past the highest EDN_SLNO over all types, or 1 for an
            ' empty table. Example: the highest is 840, so the new control gets 841. It is read
            ' inside the transaction that also inserts the row.
            Strsql = "SELECT nvl(MAX(EDN_SLNO)+1,'1') as NewEdnSlno from " & _clinicalUser & "EMR_DATAMAST"
            _sqlcmd.CommandText = Strsql
            _EMRIPdynMasterDto.EdnSlno = _sqlcmd.ExecuteScalar

            ' Counts the existing siblings: the same type, and the same parent or no parent. This
            ' decides whether the new row is the first child.
            Strsql = "SELECT count(*) as NewEdnSlno from " & _clinicalUser & "EMR_DATAMAST"
            Strsql = Strsql & " WHERE EDN_TYPE=?"
            _sqlcmd.Parameters.AddWithValue("EdnType", _EMRIPdynMasterDto.EdnType & "")
            ' An empty parent becomes IS NULL here, so top-level controls count only top-level
            ' siblings.
            If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnParentTSlno) Then
                Strsql = Strsql & " AND EDN_PARENTSLNO is null"
            Else
                Strsql = Strsql & " AND EDN_PARENTSLNO=?"
                _sqlcmd.Parameters.AddWithValue("ParentSlno", _EMRIPdynMasterDto.EdnParentTSlno)
            End If
            _sqlcmd.CommandText = Strsql
            Dim chkCnt As Integer = _sqlcmd.ExecuteScalar
            ' EdnOrder is used as a flag. It is set to 1 for the first sibling, and "" means the
            ' next block must compute the order.
            If chkCnt = 0 Then
                _EMRIPdynMasterDto.EdnOrder = 1
            Else
                _EMRIPdynMasterDto.EdnOrder = ""
            End If

            ' Appends after the current last sibling, with order MAX(EDN_ORDER)+1 among rows of
            ' the same type and parent. Example: siblings ordered 1, 2, 3 give order 4.
            If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnOrder) Then
                ' Clear drops the count query's parameters, which are still attached to the
                ' command, before new ones are bound.
                _sqlcmd.Parameters.Clear()
                Strsql = "SELECT nvl(MAX(EDN_ORDER)+1,'1') as NewEdnSlno from " & _clinicalUser & "EMR_DATAMAST "
                Strsql = Strsql & " WHERE  EDN_TYPE=?"
                _sqlcmd.Parameters.AddWithValue("EdnType", _EMRIPdynMasterDto.EdnType & "")
                If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnParentTSlno) Then
                    Strsql = Strsql & " AND EDN_PARENTSLNO is null"
                Else
                    Strsql = Strsql & " AND EDN_PARENTSLNO=?"
                    _sqlcmd.Parameters.AddWithValue("ParentSlno", _EMRIPdynMasterDto.EdnParentTSlno)
                End If
                _sqlcmd.CommandText = Strsql
                _EMRIPdynMasterDto.EdnOrder = _sqlcmd.ExecuteScalar
            End If

            ' With a selected sibling in SelId, the position comes from that row instead of the
            ' end of the list.
            If _EMRIPdynMasterDto.SelId <> "" Then
                _sqlcmd.Parameters.Clear()
                If _EMRIPdynMasterDto.InsertAction = "insert_after" Then
                    ' insert_after takes the selected row's order plus one; any other action takes
                    ' its order, so the new row goes before it. Example: selected order 2 gives 3
                    ' for insert_after and 2 otherwise. A null order counts as 0.
                    Strsql = "SELECT nvl(EDN_ORDER,0)+1 EDN_ORDER from " & _clinicalUser & "EMR_DATAMAST WHERE EDN_SLNO=?"
                Else
                    Strsql = "SELECT nvl(EDN_ORDER,0)EDN_ORDER from " & _clinicalUser & "EMR_DATAMAST WHERE EDN_SLNO=?"
                End If
                _sqlcmd.Parameters.AddWithValue("SelId", _EMRIPdynMasterDto.SelId)
                _sqlcmd.CommandText = Strsql
                _EMRIPdynMasterDto.EdnOrder = _sqlcmd.ExecuteScalar

            End If

            ' Parameters are added below in exactly the order their ? markers appear in the INSERT
            ' text. OLE DB binds by position, not by name.
            _sqlcmd.Parameters.Clear()
            Strsql = " INSERT INTO " & _clinicalUser & "EMR_DATAMAST (EDN_SLNO, "
            Strsql += "                          EDC_DESC, "
            Strsql += "                          EDN_TYPE, "
            Strsql += "                          EDN_ACTIVE, "
            Strsql += "                          EDC_USERCODE, "
            Strsql += "                          EDN_ORDER, "
            Strsql += "                          EDC_REPKEY, "
            ' The parent column and its ? are both left out when there is no parent, so the row is
            ' stored with a null EDN_PARENTSLNO.
            If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnParentTSlno) = False Then
                Strsql += "                          EDN_PARENTSLNO, "
            End If
            Strsql += "                          EDC_CONTROLTYPE, "
            Strsql += "                          EDC_CONTROLDATA, "
            Strsql += "                          EMC_TYPE,EDC_MANDATORY,EDC_CONTROLSTYLE  "
            ' Trim is called on EdnTemplateSlno, so the DTO must carry a non-null string there. A
            ' blank value leaves the column out of the insert.
            If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnTemplateSlno.Trim) = False Then
                Strsql += "                      ,EDN_TEMPLATESLNO    "
            End If
            Strsql += ",EDN_PARENTFORM )"
            Strsql += "     VALUES (?, "
            _sqlcmd.Parameters.AddWithValue("EdnSlno", _EMRIPdynMasterDto.EdnSlno & "")
            Strsql += "             ?, "
            _sqlcmd.Parameters.AddWithValue("EdcDesc", _EMRIPdynMasterDto.EdcDesc & "")
            Strsql += "?, "
            _sqlcmd.Parameters.AddWithValue("EdnType", _EMRIPdynMasterDto.EdnType & "")
            ' New controls are written with EDN_ACTIVE 0. ActivatePage sets it to 1 for the whole
            ' page.
            Strsql += "0,"
            Strsql += "?, "
            _sqlcmd.Parameters.AddWithValue("UserCode", _EMRIPdynMasterDto.UserCode & "")
            Strsql += "?,"
            _sqlcmd.Parameters.AddWithValue("EdnOrder", _EMRIPdynMasterDto.EdnOrder & "")
            Strsql += "?, "
            _sqlcmd.Parameters.AddWithValue("RepKey", _EMRIPdynMasterDto.EdcRepKey & "")
            If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnParentTSlno) = False Then
                Strsql += "?, "
                _sqlcmd.Parameters.AddWithValue("ParentSlno", _EMRIPdynMasterDto.EdnParentTSlno)
            End If
            Strsql += "?, "
            _sqlcmd.Parameters.AddWithValue("ControlType", _EMRIPdynMasterDto.EdcControlType & "")
            Strsql += "?, "
            _sqlcmd.Parameters.AddWithValue("ControlData", _EMRIPdynMasterDto.EdcControlData & "")
            ' These three markers take PageSetType, Mandatory and Style, in that order, for
            ' EMC_TYPE, EDC_MANDATORY and EDC_CONTROLSTYLE.
            Strsql += "?,?,? "
            _sqlcmd.Parameters.AddWithValue("PageSetType", _EMRIPdynMasterDto.EmcPageSetType & "")
            _sqlcmd.Parameters.AddWithValue("Mandatory", _EMRIPdynMasterDto.EdcMandatory & "")
            ' Style is added as a separately built OleDbParameter, but it still binds by position
            ' as the third of the three markers above.
            Dim _sqlparam As New OleDb.OleDbParameter("Style", _EMRIPdynMasterDto.EdcControlStyle)
            _sqlcmd.Parameters.Add(_sqlparam)
            If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnTemplateSlno.Trim) = False Then
                Strsql += " ,?"
                _sqlcmd.Parameters.AddWithValue("TemplateSlno", _EMRIPdynMasterDto.EdnTemplateSlno.Trim)
            End If
            ' The final marker is EDN_PARENTFORM, which sits after the optional template column in
            ' both the column list and the values.
            Strsql += " ,? )"
            _sqlcmd.Parameters.AddWithValue("ParentForm", _EMRIPdynMasterDto.EdnParentForm & "")

            _sqlcmd.CommandText = Strsql
            _sqlcmd.ExecuteNonQuery()

            ' After a positioned insert, every sibling at or after the new order moves down by
            ' one. Example: siblings 1, 2, 3, with the new row inserted after order 2, gives new
            ' order 3; the old 3 becomes 4, giving 1, 2, 3 (new), 4.
            If _EMRIPdynMasterDto.SelId <> "" Then
                _sqlcmd.Parameters.Clear()
                Strsql = "UPDATE " & _clinicalUser & " EMR_DATAMAST SET EDN_ORDER= NVL(EDN_ORDER,0)+1 "
                Strsql = Strsql & " WHERE  EDN_TYPE =?  "
                _sqlcmd.Parameters.AddWithValue("EdnType", _EMRIPdynMasterDto.EdnType & "")
                Strsql = Strsql & " AND  EDN_ORDER >=?  "
                _sqlcmd.Parameters.AddWithValue("EdnOrder", _EMRIPdynMasterDto.EdnOrder & "")
                ' Excludes the row just inserted; otherwise it would be shifted along with the
                ' rows it was placed among.
                Strsql = Strsql & " AND  EDN_SLNO NOT IN (?)  "
                _sqlcmd.Parameters.AddWithValue("EdnSlno", _EMRIPdynMasterDto.EdnSlno & "")
                ' The page marker row is never renumbered.
                Strsql = Strsql & " AND  EDC_DESC <> 'PageStartFor_' || ?  "
                _sqlcmd.Parameters.AddWithValue("PageType", _EMRIPdynMasterDto.EdnType & "")
                If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnParentTSlno) Then
                    Strsql = Strsql & " AND  EDN_PARENTSLNO IS NULL  "
                Else
                    Strsql = Strsql & " AND  EDN_PARENTSLNO =?  "
                    _sqlcmd.Parameters.AddWithValue("ParentSlno", _EMRIPdynMasterDto.EdnParentTSlno)
                End If

                _sqlcmd.CommandText = Strsql
                _sqlcmd.ExecuteNonQuery()
            End If


            ' Commit happens only after the insert and any shift have both succeeded, so a
            ' half-applied move is never kept.
            _transaction.Commit()
            Return True

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The transaction may not exist if the connection failed to open, hence the Nothing
            ' check before rolling back.
            If _transaction IsNot Nothing Then _transaction.Rollback()
            Return False
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites label, control type, mandatory flag, control data and style of the row with the
    ''' DTO's EdnSlno. Order and template are written when supplied; an empty template clears the
    ''' stored one.
    ''' </summary>
    Public Function UpdateControl(_EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As Boolean
        Dim _transaction As OleDb.OleDbTransaction
        Dim _sqlcmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        Dim _AppSettings As New AppSettings
        Try
            Dim _clinicalUser, Strsql As String
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            _transaction = _sqlcon.BeginTransaction
            _sqlcmd.Transaction = _transaction

            Strsql = "UPDATE " & _clinicalUser & "EMR_DATAMAST SET"
            Strsql = Strsql & " EDC_DESC=?,"
            _sqlcmd.Parameters.AddWithValue("EdcDesc", _EMRIPdynMasterDto.EdcDesc & "")
            Strsql = Strsql & " EDC_CONTROLTYPE=?,"
            _sqlcmd.Parameters.AddWithValue("ControlType", _EMRIPdynMasterDto.EdcControlType & "")
            Strsql = Strsql & " EDC_MANDATORY=?,"
            _sqlcmd.Parameters.AddWithValue("Mandatory", _EMRIPdynMasterDto.EdcMandatory & "")
            Strsql = Strsql & " EDC_CONTROLDATA=?, "
            ' Single quotes are removed from the control data before saving. Example:
            ' "O'Brien;Smith" is stored as "OBrien;Smith". Replace is called on the value, so it
            ' must not be Nothing.
            _sqlcmd.Parameters.AddWithValue("ControlData", _EMRIPdynMasterDto.EdcControlData.Replace("'", ""))
            Strsql = Strsql & " EDC_CONTROLSTYLE=? "
            Dim _sqlparam As New OleDb.OleDbParameter("Style", _EMRIPdynMasterDto.EdcControlStyle)
            _sqlcmd.Parameters.Add(_sqlparam)

            ' An empty EdnOrder leaves the stored order untouched, so a plain property edit does
            ' not disturb sibling positions.
            If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnOrder) = False Then
                Strsql = Strsql & ", EDN_ORDER=?"
                _sqlcmd.Parameters.AddWithValue("EdnOrder", _EMRIPdynMasterDto.EdnOrder)
            End If
            ' An empty template serial number sets the column to null, which removes any link the
            ' control had.
            If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnTemplateSlno) = False Then
                Strsql = Strsql & ", EDN_TEMPLATESLNO=?"
                _sqlcmd.Parameters.AddWithValue("TemplateSlno", _EMRIPdynMasterDto.EdnTemplateSlno)
            Else
                Strsql = Strsql & ", EDN_TEMPLATESLNO=null"
            End If
            ' The row is matched by serial number alone; the DTO's type is not part of the
            ' condition.
            Strsql = Strsql & " WHERE EDN_SLNO=?"
            _sqlcmd.Parameters.AddWithValue("EdnSlno", _EMRIPdynMasterDto.EdnSlno & "")
            _sqlcmd.CommandText = Strsql
            _sqlcmd.ExecuteNonQuery()


            _transaction.Commit()
            Return True

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _transaction IsNot Nothing Then _transaction.Rollback()
            Return False
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads one control, matched by type and serial number, into the DTO that was passed in. It
    ''' returns that same instance, not a copy. Null parent, control data, style and parent form
    ''' come back as empty strings.
    ''' </summary>
    Public Function GetControlProperty(_EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As EMRIPDynamicPageGenerationMasterDto
        Dim _AppSettings As New AppSettings
        Dim _dtmenu As New DataTable
        Dim _sqlcmd As OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        _sqlcmd = New OleDb.OleDbCommand
        _dtmenu = New DataTable
        Dim _clinicalUser As String
        Dim Strsql As String = ""
        Try
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            Strsql = " SELECT EMR_DATAMAST.EDN_SLNO as ednslno, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_DESC as CntrlLabel, "
            Strsql = Strsql & "       EMR_DATAMAST.EDN_ORDER, "
            Strsql = Strsql & "       EMR_DATAMAST.EDN_PARENTSLNO, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_CONTROLTYPE, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_CONTROLDATA, "
            Strsql = Strsql & "       NVL(EMR_DATAMAST.EDC_MANDATORY,'N') EDC_MANDATORY, "
            Strsql = Strsql & "       EMR_DATAMAST.EDN_TEMPLATESLNO,EMR_DATAMAST.EDC_CONTROLSTYLE,EMR_DATAMAST.EDN_PARENTFORM "
            Strsql = Strsql & "  FROM " & _clinicalUser & "EMR_DATAMAST "
            Strsql = Strsql & "  WHERE  EMR_DATAMAST.EDN_TYPE=?"
            _sqlcmd.Parameters.AddWithValue("EdnType", _EMRIPdynMasterDto.EdnType & "")
            Strsql = Strsql & "  AND  EMR_DATAMAST.EDN_SLNO=?"
            _sqlcmd.Parameters.AddWithValue("EdnSlno", _EMRIPdynMasterDto.EdnSlno & "")

            _sqlcmd.CommandText = Strsql
            Using _sqlreader As OleDb.OleDbDataReader = _sqlcmd.ExecuteReader
                _dtmenu.Load(_sqlreader)
            End Using
            ' When no row matches, Rows(0) throws, the catch logs it and the method returns
            ' Nothing.
            _EMRIPdynMasterDto.EdnSlno = _dtmenu.Rows(0).Item("ednslno")
            _EMRIPdynMasterDto.EdcDesc = _dtmenu.Rows(0).Item("CntrlLabel")
            _EMRIPdynMasterDto.EdnOrder = _dtmenu.Rows(0).Item("EDN_ORDER")
            ' A null parent becomes "", matching the IsNullOrEmpty checks the other methods use
            ' for "top level".
            If IsDBNull(_dtmenu.Rows(0).Item("EDN_PARENTSLNO")) Then
                _EMRIPdynMasterDto.EdnParentTSlno = ""
            Else
                _EMRIPdynMasterDto.EdnParentTSlno = _dtmenu.Rows(0).Item("EDN_PARENTSLNO")
            End If

            _EMRIPdynMasterDto.EdcControlType = _dtmenu.Rows(0).Item("EDC_CONTROLTYPE")
            If IsDBNull(_dtmenu.Rows(0).Item("EDC_CONTROLDATA")) Then
                _EMRIPdynMasterDto.EdcControlData = ""
            Else
                _EMRIPdynMasterDto.EdcControlData = _dtmenu.Rows(0).Item("EDC_CONTROLDATA")
            End If

            _EMRIPdynMasterDto.EdcMandatory = _dtmenu.Rows(0).Item("EDC_MANDATORY")
            ' When the stored template is null, the DTO keeps whatever EdnTemplateSlno it already
            ' had.
            If IsDBNull(_dtmenu.Rows(0).Item("EDN_TEMPLATESLNO")) = False Then
                _EMRIPdynMasterDto.EdnTemplateSlno = _dtmenu.Rows(0).Item("EDN_TEMPLATESLNO")
            End If

            If IsDBNull(_dtmenu.Rows(0).Item("EDC_CONTROLSTYLE")) Then
                _EMRIPdynMasterDto.EdcControlStyle = ""
            Else
                _EMRIPdynMasterDto.EdcControlStyle = _dtmenu.Rows(0).Item("EDC_CONTROLSTYLE")
            End If
            If IsDBNull(_dtmenu.Rows(0).Item("EDN_PARENTFORM")) Then
                _EMRIPdynMasterDto.EdnParentForm = ""
            Else
                _EMRIPdynMasterDto.EdnParentForm = _dtmenu.Rows(0).Item("EDN_PARENTFORM")
            End If
            _sqlcon.Close()
            Return _EMRIPdynMasterDto
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Swaps a control with the sibling just above it. It returns False without writing when the
    ''' control is already at order 1, and True after both updates commit.
    ''' </summary>
    Public Function MoveControlUp(_EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As Boolean
        Dim _transaction As OleDb.OleDbTransaction
        Dim _sqlcmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim dtbl As New DataTable
        Try
            Dim _clinicalUser, Strsql As String
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            _transaction = _sqlcon.BeginTransaction
            _sqlcmd.Transaction = _transaction

            ' The control's own type, order and parent are read first, so the caller only needs to
            ' supply EdnSlno.
            Strsql = "SELECT"
            Strsql += "       EDN_TYPE, "
            Strsql += "       EDN_ORDER, "
            Strsql += "       EDN_PARENTSLNO"
            Strsql += "  FROM " & _clinicalUser & "EMR_DATAMAST "
            Strsql += "  WHERE EDN_SLNO=?"
            _sqlcmd.Parameters.AddWithValue("EdnSlno", _EMRIPdynMasterDto.EdnSlno & "")
            _sqlcmd.CommandText = Strsql

            Using _sqlreader As OleDb.OleDbDataReader = _sqlcmd.ExecuteReader
                dtbl.Load(_sqlreader)
            End Using

            If IsDBNull(dtbl.Rows(0).Item("EDN_PARENTSLNO")) = False Then
                _EMRIPdynMasterDto.EdnParentTSlno = dtbl.Rows(0).Item("EDN_PARENTSLNO")
            End If
            _EMRIPdynMasterDto.EdnType = dtbl.Rows(0).Item("EDN_TYPE")
            _EMRIPdynMasterDto.EdnOrder = dtbl.Rows(0).Item("EDN_ORDER")
            ' Order 1 is the top of the sibling list, so there is nothing to swap with.
            If _EMRIPdynMasterDto.EdnOrder = 1 Then
                Return False
            End If

            ' The neighbour is moved first: the row at order-1 takes this row's order. Doing this
            ' row first would leave two rows at order-1, and the neighbour's update would then
            ' match both. Example: this row at 3, neighbour at 2; the neighbour becomes 3, then
            ' this row becomes 2.
            _sqlcmd.Parameters.Clear()
            ' Type and order values are written into the text as numbers; only the parent is a ?
            ' parameter. The order is converted to a number for the subtraction.
            Strsql = " update " & _clinicalUser & "EMR_DATAMAST set EDN_ORDER=" & _EMRIPdynMasterDto.EdnOrder
            Strsql += " WHERE EDN_TYPE=" & _EMRIPdynMasterDto.EdnType
            Strsql += " AND EDN_ORDER= " & _EMRIPdynMasterDto.EdnOrder - 1
            Strsql += " AND  EDC_DESC <> 'PageStartFor_" & _EMRIPdynMasterDto.EdnType & "'  "
            If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnParentTSlno) Then
                Strsql += " AND EDN_PARENTSLNO is null"
            Else
                Strsql += " AND EDN_PARENTSLNO=?"
                _sqlcmd.Parameters.AddWithValue("ParentSlno", _EMRIPdynMasterDto.EdnParentTSlno)
            End If
            _sqlcmd.CommandText = Strsql
            _sqlcmd.ExecuteNonQuery()

            _sqlcmd.Parameters.Clear()
            ' This row is matched by serial number and takes the freed position order-1. The
            ' EdnSlno and ParentSlno parameters follow the order of their markers.
            Strsql = " update " & _clinicalUser & "EMR_DATAMAST set EDN_ORDER=" & _EMRIPdynMasterDto.EdnOrder - 1
            Strsql += " WHERE EDN_TYPE=" & _EMRIPdynMasterDto.EdnType
            Strsql += " AND EDN_SLNO= ?"
            _sqlcmd.Parameters.AddWithValue("EdnSlno", _EMRIPdynMasterDto.EdnSlno & "")
            Strsql += " AND  EDC_DESC <> 'PageStartFor_" & _EMRIPdynMasterDto.EdnType & "'  "
            If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnParentTSlno) Then
                Strsql += " AND EDN_PARENTSLNO is null"
            Else
                Strsql += " AND EDN_PARENTSLNO=?"
                _sqlcmd.Parameters.AddWithValue("ParentSlno", _EMRIPdynMasterDto.EdnParentTSlno)
            End If
            _sqlcmd.CommandText = Strsql
            _sqlcmd.ExecuteNonQuery()
            _transaction.Commit()
            Return True

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _transaction IsNot Nothing Then _transaction.Rollback()
            Return False
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Swaps a control with the sibling just below it. It returns False without writing when the
    ''' control is already last among its siblings.
    ''' </summary>
    Public Function MoveControlDown(_EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As Boolean
        Dim _transaction As OleDb.OleDbTransaction
        Dim _sqlcmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim dtbl As New DataTable
        Try
            Dim _clinicalUser, Strsql As String
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            _transaction = _sqlcon.BeginTransaction
            _sqlcmd.Transaction = _transaction

            Strsql = "SELECT"
            Strsql += "       EDN_TYPE, "
            Strsql += "       EDN_ORDER, "
            Strsql += "       EDN_PARENTSLNO"
            Strsql += "  FROM " & _clinicalUser & "EMR_DATAMAST "
            Strsql += "  WHERE EDN_SLNO=?"
            _sqlcmd.Parameters.AddWithValue("EdnSlno", _EMRIPdynMasterDto.EdnSlno & "")
            _sqlcmd.CommandText = Strsql

            Using _sqlreader As OleDb.OleDbDataReader = _sqlcmd.ExecuteReader
                dtbl.Load(_sqlreader)
            End Using

            If IsDBNull(dtbl.Rows(0).Item("EDN_PARENTSLNO")) = False Then
                _EMRIPdynMasterDto.EdnParentTSlno = dtbl.Rows(0).Item("EDN_PARENTSLNO")
            End If
            _EMRIPdynMasterDto.EdnType = dtbl.Rows(0).Item("EDN_TYPE")
            _EMRIPdynMasterDto.EdnOrder = dtbl.Rows(0).Item("EDN_ORDER")

            _sqlcmd.Parameters.Clear()
            ' Counts the siblings of the same type and parent. A control whose order equals that
            ' count is treated as last.
            Strsql = "select count(*) from " & _clinicalUser & "EMR_DATAMAST WHERE EDN_TYPE=" & _EMRIPdynMasterDto.EdnType
            If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnParentTSlno) Then
                Strsql += " AND EDN_PARENTSLNO is null"
            Else
                Strsql += " AND EDN_PARENTSLNO=?"
                _sqlcmd.Parameters.AddWithValue("ParentSlno", _EMRIPdynMasterDto.EdnParentTSlno)
            End If
            _sqlcmd.CommandText = Strsql
            ' Example: four siblings and this control at order 4 gives False. At order 2 it goes
            ' on to swap with order 3.
            If _EMRIPdynMasterDto.EdnOrder = _sqlcmd.ExecuteScalar Then
                Return False
            End If
            _sqlcmd.Parameters.Clear()
            ' As in MoveControlUp, the neighbour at order+1 is moved first to this row's order, so
            ' the two rows never share a position before the second update.
            Strsql = " update " & _clinicalUser & "EMR_DATAMAST set EDN_ORDER=" & _EMRIPdynMasterDto.EdnOrder
            Strsql += " WHERE EDN_TYPE=" & _EMRIPdynMasterDto.EdnType
            Strsql += " AND EDN_ORDER= " & _EMRIPdynMasterDto.EdnOrder + 1
            Strsql += " AND  EDC_DESC <> 'PageStartFor_" & _EMRIPdynMasterDto.EdnType & "'  "
            If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnParentTSlno) Then
                Strsql += " AND EDN_PARENTSLNO is null"
            Else
                Strsql += " AND EDN_PARENTSLNO=?"
                _sqlcmd.Parameters.AddWithValue("ParentSlno", _EMRIPdynMasterDto.EdnParentTSlno)
            End If

            _sqlcmd.CommandText = Strsql
            _sqlcmd.ExecuteNonQuery()

            _sqlcmd.Parameters.Clear()
            ' This row then takes order+1, matched by serial number. The parameters are added in
            ' marker order: EdnSlno, then ParentSlno.
            Strsql = " update " & _clinicalUser & "EMR_DATAMAST set EDN_ORDER=" & _EMRIPdynMasterDto.EdnOrder + 1
            Strsql += " WHERE EDN_TYPE=" & _EMRIPdynMasterDto.EdnType
            Strsql += " AND EDN_SLNO= ?"
            _sqlcmd.Parameters.AddWithValue("EdnSlno", _EMRIPdynMasterDto.EdnSlno & "")
            Strsql += " AND  EDC_DESC <> 'PageStartFor_" & _EMRIPdynMasterDto.EdnType & "'  "
            If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnParentTSlno) Then
                Strsql += " AND EDN_PARENTSLNO is null"
            Else
                Strsql += " AND EDN_PARENTSLNO=?"
                _sqlcmd.Parameters.AddWithValue("ParentSlno", _EMRIPdynMasterDto.EdnParentTSlno)
            End If
            _sqlcmd.CommandText = Strsql
            _sqlcmd.ExecuteNonQuery()
            _transaction.Commit()
            Return True

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _transaction IsNot Nothing Then _transaction.Rollback()
            Return False
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one control and renumbers the remaining siblings that have a control type, in their
    ''' current order, as 1, 2, 3 and so on. Both steps run in one transaction.
    ''' </summary>
    Public Function RemoveControl(_EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As Boolean
        Dim _transaction As OleDb.OleDbTransaction
        Dim _sqlcmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        Dim _AppSettings As New AppSettings
        Try
            Dim _clinicalUser, Strsql As String
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            _transaction = _sqlcon.BeginTransaction
            _sqlcmd.Transaction = _transaction


            ' GetControlProperty runs on its own connection, outside this transaction. It fills in
            ' the type and parent, and must be called before the delete because the row is gone
            ' afterwards. If it returns Nothing, the next line throws and everything rolls back.
            _EMRIPdynMasterDto = GetControlProperty(_EMRIPdynMasterDto)
            Strsql = "DELETE FROM " & _clinicalUser & "EMR_DATAMAST WHERE EDN_SLNO=?"
            _sqlcmd.Parameters.AddWithValue("EdnSlno", _EMRIPdynMasterDto.EdnSlno & "")
            _sqlcmd.CommandText = Strsql
            _sqlcmd.ExecuteNonQuery()


            ' Reads back the surviving siblings (the same type and parent, with a control type)
            ' sorted by EDN_ORDER. These rows drive the renumbering loop.
            Dim _dtmenu As New DataTable
            _sqlcmd.Parameters.Clear()
            Strsql = " SELECT EMR_DATAMAST.EDN_SLNO as ednslno, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_DESC as CntrlLabel, "
            Strsql = Strsql & "       EMR_DATAMAST.EDN_TYPE, "
            Strsql = Strsql & "       EMR_DATAMAST.EDN_ACTIVE, "
            Strsql = Strsql & "       EMR_DATAMAST.EDD_DATE, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_USERCODE, "
            Strsql = Strsql & "       EMR_DATAMAST.EDN_ORDER, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_REPKEY, "
            Strsql = Strsql & "       EMR_DATAMAST.EDN_PARENTSLNO, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_CONTROLTYPE, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_CONTROLDATA "

            Strsql = Strsql & "  FROM " & _clinicalUser & "EMR_DATAMAST "
            Strsql = Strsql & "  WHERE  EMR_DATAMAST.EDN_TYPE=?"
            _sqlcmd.Parameters.AddWithValue("EdnType", _EMRIPdynMasterDto.EdnType & "")
            ' Here an empty parent means IS NULL, so only top-level rows are renumbered for a
            ' top-level delete.
            If String.IsNullOrEmpty(_EMRIPdynMasterDto.EdnParentTSlno) = False Then
                Strsql = Strsql & "  AND  EMR_DATAMAST.EDN_PARENTSLNO=?"
                _sqlcmd.Parameters.AddWithValue("ParentSlno", _EMRIPdynMasterDto.EdnParentTSlno)
            Else
                Strsql = Strsql & "  AND  EMR_DATAMAST.EDN_PARENTSLNO is null"
            End If
            Strsql = Strsql & "    AND   EMR_DATAMAST.EDC_CONTROLTYPE is not null "
            Strsql = Strsql & "  ORDER BY EDN_ORDER"
            _sqlcmd.CommandText = Strsql
            Using _sqlreader As OleDb.OleDbDataReader = _sqlcmd.ExecuteReader
                _dtmenu.Load(_sqlreader)
            End Using
            ' Gaps left by the delete are closed by counting up from 1. Example: siblings 1, 2, 3,
            ' 4 with 2 deleted leaves 1, 3, 4, which are rewritten as 1, 2, 3.
            Dim ordercntr As Integer
            ordercntr = 1
            For Each rowdyn As DataRow In _dtmenu.Rows
                Dim _DtCtrl As New EMRIPDynamicPageGenerationMasterDto
                _DtCtrl.EdnSlno = rowdyn.Item("ednslno")
                _DtCtrl.EdcDesc = rowdyn.Item("CntrlLabel")
                If IsDBNull(rowdyn.Item("EDC_CONTROLDATA")) Then
                    _DtCtrl.EdcControlData = ""
                Else
                    _DtCtrl.EdcControlData = rowdyn.Item("EDC_CONTROLDATA")
                End If

                _DtCtrl.EdcControlType = rowdyn.Item("EDC_CONTROLTYPE")
                _DtCtrl.EdnOrder = ordercntr
                ordercntr = ordercntr + 1

                _sqlcmd.Parameters.Clear()
                Strsql = "UPDATE " & _clinicalUser & "EMR_DATAMAST SET"
                Strsql = Strsql & " EDC_DESC=?,"
                _sqlcmd.Parameters.AddWithValue("EdcDesc", _DtCtrl.EdcDesc & "")
                Strsql = Strsql & " EDC_CONTROLTYPE=?,"
                _sqlcmd.Parameters.AddWithValue("ControlType", _DtCtrl.EdcControlType & "")
                Strsql = Strsql & " EDC_CONTROLDATA=?,"
                ' Label, type and data are written back as read, except that single quotes are
                ' stripped from the control data, as in UpdateControl.
                _sqlcmd.Parameters.AddWithValue("ControlData", _DtCtrl.EdcControlData.Replace("'", ""))
                Strsql = Strsql & " EDN_ORDER=?"
                _sqlcmd.Parameters.AddWithValue("EdnOrder", _DtCtrl.EdnOrder & "")
                Strsql = Strsql & " WHERE EDN_SLNO=?"
                _sqlcmd.Parameters.AddWithValue("EdnSlno", _DtCtrl.EdnSlno & "")
                _sqlcmd.CommandText = Strsql
                _sqlcmd.ExecuteNonQuery()
            Next
            _transaction.Commit()
            Return True

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _transaction IsNot Nothing Then _transaction.Rollback()
            Return False
        Finally
            ' Close runs before Dispose here. Both release the connection, and the ordering only
            ' matters if Close throws.
            _sqlcon.Close()
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows of the DTO's type whose parent is the DTO's EdnSlno, that is, its direct
    ''' children. Callers get rows, not a number, and count them themselves.
    ''' </summary>
    Public Function GetChildCountForParent(_EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As DataTable
        Dim _AppSettings As New AppSettings
        Dim dtbl As New DataTable
        Dim _sqlcmd As OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        _sqlcmd = New OleDb.OleDbCommand
        dtbl = New DataTable
        Dim _clinicalUser As String
        Dim Strsql As String = ""
        Try
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            Strsql = " SELECT EMR_DATAMAST.EDN_SLNO as ednslno, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_DESC as CntrlLabel, "
            Strsql = Strsql & "       EMR_DATAMAST.EDN_TYPE, "
            Strsql = Strsql & "       EMR_DATAMAST.EDN_ACTIVE, "
            Strsql = Strsql & "       EMR_DATAMAST.EDD_DATE, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_USERCODE, "
            Strsql = Strsql & "       EMR_DATAMAST.EDN_ORDER, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_REPKEY, "
            Strsql = Strsql & "       EMR_DATAMAST.EDN_PARENTSLNO, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_CONTROLTYPE, "
            Strsql = Strsql & "       EMR_DATAMAST.EDC_CONTROLDATA "
            Strsql = Strsql & " FROM " & _clinicalUser & "EMR_DATAMAST WHERE EDN_TYPE=?"
            _sqlcmd.Parameters.AddWithValue("EdnType", _EMRIPdynMasterDto.EdnType & "")
            ' The parameter named EdnSlno binds to EDN_PARENTSLNO. The name has no effect because
            ' binding is by position.
            Strsql = Strsql & " AND EDN_PARENTSLNO=?"
            _sqlcmd.Parameters.AddWithValue("EdnSlno", _EMRIPdynMasterDto.EdnSlno & "")

            _sqlcmd.CommandText = Strsql
            Using _sqlreader As OleDb.OleDbDataReader = _sqlcmd.ExecuteReader
                dtbl.Load(_sqlreader)
            End Using

            Return dtbl
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlcon.Close()
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks every row of the DTO's page type active (EDN_ACTIVE=1), undoing the 0 written by
    ''' AddControl. Returns False on failure.
    ''' </summary>
    Public Function ActivatePage(_EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As Boolean
        Dim _transaction As OleDb.OleDbTransaction
        Dim _sqlcmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        Dim _AppSettings As New AppSettings
        Try
            Dim _clinicalUser, Strsql As String
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            _transaction = _sqlcon.BeginTransaction
            _sqlcmd.Transaction = _transaction
            Strsql = "UPDATE " & _clinicalUser & "EMR_DATAMAST SET EDN_ACTIVE=1 WHERE EDN_TYPE=?"
            _sqlcmd.Parameters.AddWithValue("EdnType", _EMRIPdynMasterDto.EdnType & "")
            _sqlcmd.CommandText = Strsql
            _sqlcmd.ExecuteNonQuery()
            _transaction.Commit()
            Return True

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _transaction IsNot Nothing Then _transaction.Rollback()
            Return False
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds a page to the menus in one transaction. Optionally it first creates a new SUBMENU
    ''' group; then it writes a WEBMENU entry with a generated id and a SUMMARYDISPORDER row tied to
    ''' the page type and the session doctor's department code.
    ''' </summary>
    Public Function AddNewFormToWebMenu(_EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto, OPIP As String, Optional NewGroup As Boolean = False, Optional _Module As String = "", Optional _MenuType As String = "PM") As Boolean
        Dim _transaction As OleDb.OleDbTransaction
        Dim _sqlcmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim dtbl As New DataTable
        Try
            Dim _clinicalUser, Strsql As String
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            _transaction = _sqlcon.BeginTransaction
            _sqlcmd.Transaction = _transaction

            If NewGroup = True Then
                ' The new group number is one past the highest NMAIN_MENU in this module, or 1 for
                ' the module's first group. Example: groups 1 to 4 give 5.
                Strsql = "SELECT nvl(MAX(NMAIN_MENU)+1,'1') from SUBMENU where CMODULE=?"
                _sqlcmd.Parameters.AddWithValue("Module", _Module & "")
                _sqlcmd.CommandText = Strsql
                ' The new group number is stored on the DTO, so the WEBMENU insert below uses it
                ' as NMain_Menu.
                _EMRIPdynMasterDto.NMainMenu = _sqlcmd.ExecuteScalar

                _sqlcmd.Parameters.Clear()
                Strsql = "INSERT INTO SUBMENU"
                Strsql += "  (CMODULE,"
                Strsql += "  NMAIN_MENU,"
                Strsql += "  SUBMENU_NAME,"
                Strsql += "  ENTRY_REPORT,CMENU_TYPE)"
                Strsql += "  values("
                Strsql += "?,"
                _sqlcmd.Parameters.AddWithValue("Module", _Module & "")
                Strsql += "?,"
                _sqlcmd.Parameters.AddWithValue("MainMenu", _EMRIPdynMasterDto.NMainMenu & "")
                Strsql += "?,"
                _sqlcmd.Parameters.AddWithValue("SubMenuName", _EMRIPdynMasterDto.NSubMenuName & "")
                Strsql += "'E',?)"
                _sqlcmd.Parameters.AddWithValue("MenuType", _MenuType & "")
                _sqlcmd.CommandText = Strsql
                _sqlcmd.ExecuteScalar
            End If

            Dim _Dpcode As String = ""
            _sqlcmd.Parameters.Clear()
            ' Takes the first run of digits in each NSUBMENU_ID that starts with the module code,
            ' and adds one to the largest. With no match it is 1. Example: module IP with IP007
            ' and IP012 existing gives 13.
            Strsql = "Select NVL(max(to_number(regexp_substr(NSUBMENU_ID, '\d+')))+1,1) NEWID from WEBMENU WHERE NSUBMENU_ID like ?"
            _sqlcmd.Parameters.AddWithValue("Module", _Module & "%")
            _sqlcmd.CommandText = Strsql
            Dim _WebMenuId As Integer = _sqlcmd.ExecuteScalar
            ' The id is the module code plus the number padded to at least three digits. Example:
            ' IP and 13 give IP013. Format does not cut longer numbers, so 1234 stays 1234.
            _EMRIPdynMasterDto.NSubMenuID = _Module & Format(_WebMenuId, "000").ToString

            _sqlcmd.Parameters.Clear()
            Strsql = " INSERT INTO WEBMENU "
            Strsql += "(CMODULE,"
            Strsql += "NMAIN_MENU,"
            Strsql += "NSUBMENU_ID,"
            Strsql += "NSUBMENU_NAME,"
            Strsql += "CMENU_URL,"
            Strsql += "NMENU_ORDER,CMENU_UNIQUEID)"
            Strsql += "values"
            Strsql += "(?,"
            _sqlcmd.Parameters.AddWithValue("Module", _Module & "")
            Strsql += "?,"
            ' Trim is called on NMainMenu, NSubMenuID, NSubMenuName and CMenuURL, so all four must
            ' be non-null strings.
            _sqlcmd.Parameters.AddWithValue("MainMenu", _EMRIPdynMasterDto.NMainMenu.Trim)
            Strsql += "?,"
            _sqlcmd.Parameters.AddWithValue("SubMenuId", _EMRIPdynMasterDto.NSubMenuID.Trim)
            Strsql += "?,"
            _sqlcmd.Parameters.AddWithValue("SubMenuName", _EMRIPdynMasterDto.NSubMenuName.Trim)
            Strsql += "?,"
            _sqlcmd.Parameters.AddWithValue("MenuUrl", _EMRIPdynMasterDto.CMenuURL.Trim)
            ' The menu order is the fixed literal 99999.
            Strsql += "99999,?)"
            ' The unique id is the menu name with spaces removed. Example: "Pain Score" becomes
            ' "PainScore". The same value is written to SUMMARYDISPORDER so the two rows match.
            _sqlcmd.Parameters.AddWithValue("UniqueId", _EMRIPdynMasterDto.NSubMenuName.Trim.Replace(" ", ""))
            _sqlcmd.CommandText = Strsql
            _sqlcmd.ExecuteNonQuery()

            _sqlcmd.Parameters.Clear()
            ' The new serial number leaves a step of 50 after the current highest. Example:
            ' highest 300 gives 350. An empty table gives 50.
            Strsql = "Select nvl(max(SDN_SLNO),0)+50 slno from SUMMARYDISPORDER"
            _sqlcmd.CommandText = Strsql
            Dim _SdnSlno As Double
            _SdnSlno = _sqlcmd.ExecuteScalar

            ' The department code comes from the doctor code in the session through doctor and
            ' speciality. When no row matches, ExecuteScalar gives Nothing and the & "" turns it
            ' into an empty string.
            Strsql = "Select speciality.dp_code from doctor,speciality where doctor.sp_code=speciality.sp_code and doctor.do_code=?"
            _sqlcmd.Parameters.AddWithValue("DoCode", HttpContext.Current.Session("DoCode") & "")
            _sqlcmd.CommandText = Strsql
            _Dpcode = _sqlcmd.ExecuteScalar & ""

            _sqlcmd.Parameters.Clear()
            Strsql = "Insert into SUMMARYDISPORDER(SDN_SLNO, SDC_MENUNAME, CMODULE, SDC_TYPE, SDN_ORDER, SDD_EDTDATE, SDC_DISPSTATUS, SDC_PRINTSTATUS,"
            Strsql = Strsql & "SDC_TransactionName,EDN_TYPE,CMENU_UNIQUEID,DP_CODE) values("
            ' The same number fills both SDN_SLNO and SDN_ORDER. The remaining values are literals
            ' apart from the ? markers.
            Strsql = Strsql & "" & _SdnSlno & ",'Dynamic Pages',?,'TREATMENT SUMMARY'," & _SdnSlno & ",sysdate,'Y','Y',?,"
            _sqlcmd.Parameters.AddWithValue("Module", _Module & "")
            _sqlcmd.Parameters.AddWithValue("TransactionName", _EMRIPdynMasterDto.NSubMenuName.Trim)
            ' Val reads the leading numeric part of EdnType. Example: "12" gives 12, and text that
            ' does not start with a digit gives 0.
            Strsql = Strsql & "" & Val(_EMRIPdynMasterDto.EdnType) & ",?,?)"
            _sqlcmd.Parameters.AddWithValue("UniqueId", _EMRIPdynMasterDto.NSubMenuName.Trim.Replace(" ", ""))
            ' Parameter order follows the markers: Module, TransactionName, UniqueId, DpCode.
            _sqlcmd.Parameters.AddWithValue("DpCode", _Dpcode)

            _sqlcmd.CommandText = Strsql
            _sqlcmd.ExecuteNonQuery()

            _transaction.Commit()

            Return True

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _transaction IsNot Nothing Then _transaction.Rollback()
            Return False
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reports whether IPCOMPLAINTEXAM holds any rows saved for this page type and control, by
    ''' testing COUNT(*) against zero.
    ''' </summary>
    Public Function ChkIfControlHasSavedData(_PageType As String, _ControlId As String) As Boolean
        Dim _AppSettings As New AppSettings
        Dim dtbl As New DataTable
        Dim _sqlcmd As OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        _sqlcmd = New OleDb.OleDbCommand
        dtbl = New DataTable
        Dim _clinicalUser As String
        Dim Strsql As String = ""
        Try
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon

            Strsql = "SELECT COUNT(*) from " & _clinicalUser & "IPCOMPLAINTEXAM WHERE EDN_TYPE=? AND EDN_SLNO=?"
            _sqlcmd.Parameters.AddWithValue("PageType", _PageType & "")
            _sqlcmd.Parameters.AddWithValue("ControlId", _ControlId & "")
            _sqlcmd.CommandText = Strsql
            Dim _COUNT As Long = 0
            _COUNT = _sqlcmd.ExecuteScalar
            If _COUNT > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure it returns True, the same answer as when saved data exists.
            Return True
        Finally
            _sqlcon.Close()
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-column table (ControlType) for the control matching both serial number and
    ''' page type. It is empty when none matches and Nothing on failure.
    ''' </summary>
    Public Function GetControlType(_EMRIPdynMasterDto As EMRIPDynamicPageGenerationMasterDto) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _dtmenu As New DataTable
        Dim _sqlcmd As OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        _sqlcmd = New OleDb.OleDbCommand
        _dtmenu = New DataTable
        Dim _clinicalUser As String
        Dim Strsql As String = ""
        Try
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            Strsql = " SELECT EMR_DATAMAST.EDC_CONTROLTYPE as ControlType"
            Strsql = Strsql & "  FROM " & _clinicalUser & "EMR_DATAMAST "
            Strsql = Strsql & " WHERE EMR_DATAMAST.EDN_SLNO = ? AND EMR_DATAMAST.EDN_TYPE = ?"
            _sqlcmd.Parameters.AddWithValue("EdnSlno", _EMRIPdynMasterDto.EdnSlno & "")
            _sqlcmd.Parameters.AddWithValue("EdnType", _EMRIPdynMasterDto.EdnType & "")
            _sqlcmd.CommandText = Strsql
            Using _sqlreader As OleDb.OleDbDataReader = _sqlcmd.ExecuteReader
                _dtmenu.Load(_sqlreader)
            End Using
            _sqlcon.Close()
            Return _dtmenu
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The parameters are untyped, so they are Object and the ToUpper call is resolved at run time.
    ''' Returns the matching menu name from the given module, or Nothing when there is no match or
    ''' on failure.
    ''' </summary>
    Public Function CheckIfNameForPageExistInWebMenu(pageName, OPIP) As String
        Dim _AppSettings As New AppSettings
        Dim dtbl As New DataTable
        Dim _sqlcmd As OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        Dim _IsExist
        _sqlcmd = New OleDb.OleDbCommand
        dtbl = New DataTable
        Dim _clinicalUser As String
        Dim Strsql As String = ""
        Try
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            ' No wildcards are added, so LIKE acts as a case-insensitive equality test, unless the
            ' name itself contains % or _, which still act as wildcards.
            Strsql = "select  nsubmenu_name from webmenu where upper(nsubmenu_name) like ? AND CMODULE=?"
            _sqlcmd.Parameters.AddWithValue("PageName", pageName.toUpper & "")
            _sqlcmd.Parameters.AddWithValue("Module", OPIP & "")
            _sqlcmd.CommandText = Strsql
            ' ExecuteScalar returns the first matching name, or Nothing when no row matches.
            _IsExist = _sqlcmd.ExecuteScalar
            If String.IsNullOrEmpty(_IsExist) Then
                _sqlcmd.Parameters.Clear()
                Strsql = "select  nsubmenu_name from webmenu where upper(nsubmenu_name) like ? AND CMODULE=?"
                _sqlcmd.Parameters.AddWithValue("PageName", pageName.toUpper & "")
                _sqlcmd.Parameters.AddWithValue("Module", OPIP & "")
                _sqlcmd.CommandText = Strsql
                _IsExist = _sqlcmd.ExecuteScalar
            End If
            _sqlcon.Close()
            Return _IsExist
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes a page-wide style onto the type's PageStartFor_ marker row. The function is declared
    ''' As String, so the Boolean results come back as "True" or "False".
    ''' </summary>
    Public Function SaveCommonStyleForPage(_pagetype As String, _CommonStyle As String) As String


        Dim _transaction As OleDb.OleDbTransaction
        Dim _sqlcmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim dtbl As New DataTable
        Try
            Dim _clinicalUser As String
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            _transaction = _sqlcon.BeginTransaction
            _sqlcmd.Transaction = _transaction

            ' An empty page type skips the update and returns "False". The transaction opened
            ' above is then never committed.
            If _pagetype <> "" Then


                Dim Strsql As String = " UPDATE " & _clinicalUser & "EMR_DATAMAST "
                Strsql += " SET "
                Strsql += "EDC_CONTROLSTYLE=?  "

                Strsql += "WHERE  "
                Strsql += "EDN_TYPE=? "
                ' The marker row is found by the text 'PageStartFor_' joined with the type.
                ' Example: type 14 matches EDC_DESC 'PageStartFor_14'.
                Strsql += "AND EDC_DESC='PageStartFor_' || ?  "

                ' Parameters are added as Style, PageType, PageStart, matching the three markers
                ' from left to right.
                Dim _sqlparam As New OleDb.OleDbParameter("Style", _CommonStyle)
                _sqlcmd.Parameters.Add(_sqlparam)
                _sqlcmd.Parameters.AddWithValue("PageType", _pagetype)
                _sqlcmd.Parameters.AddWithValue("PageStart", _pagetype)
                _sqlcmd.CommandText = Strsql
                _sqlcmd.ExecuteNonQuery()
                _transaction.Commit()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _transaction IsNot Nothing Then _transaction.Rollback()
            Return False
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Copies the controls in _dynMstrList as a new page. It gives the page a new type and every
    ''' control a new serial number, remaps parent links, script references and template types from
    ''' old to new numbers, and optionally adds menu and template rows. All of this happens in one
    ''' transaction. Returns the new type, or 0 on failure.
    ''' </summary>
    Public Function ImportForm(FormType As String, _dynMstrList As List(Of EMRIPDynamicPageGenerationMasterDto), Optional IsNewMenuGroup As Boolean = False, Optional SubMenuId As String = "", Optional EmrTemplateList As List(Of EMRItemTemplateDto) = Nothing, Optional _ModuleCode As String = "", Optional _PageAction As String = "", Optional _SingleUse As String = "", Optional _MaximizeOnLoad As String = "", Optional _MenuType As String = "PM") As Long

        Dim _transaction As OleDb.OleDbTransaction
        Dim _sqlcmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        Dim _AppSettings As New AppSettings
        Try
            Dim _clinicalUser, Strsql As String
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            _transaction = _sqlcon.BeginTransaction
            _sqlcmd.Transaction = _transaction

            '' New type for new page
            Dim NewEDN_TYPE As Long

            ' The new page type is one past the highest existing type, or 1. It is never 0, which
            ' keeps 0 free as the failure value.
            Strsql = "SELECT  nvl(MAX(EDN_TYPE)+1,1) EDN_TYPE  from " & _clinicalUser & "EMR_DATAMAST"
            _sqlcmd.CommandText = Strsql
            NewEDN_TYPE = _sqlcmd.ExecuteScalar

            '' create lists of controlId for ip complain exam
            For Each _dyn In _dynMstrList
                ' SelId takes over the control's old serial number before EdnSlno is overwritten.
                ' The parent remapping and script rewriting below both look up the old number
                ' there.
                _dyn.SelId = _dyn.EdnSlno
                ' Each control's insert happens before the next MAX is read on the same
                ' transaction, so the list gets consecutive new numbers. Example: highest 500
                ' gives 501, 502, 503 for three controls.
                Strsql = "SELECT nvl(MAX(EDN_SLNO)+1,'1') as NewEdnSlno from " & _clinicalUser & "EMR_DATAMAST"
                _sqlcmd.CommandText = Strsql
                _dyn.EdnSlno = _sqlcmd.ExecuteScalar

                '' Check the Control for PageStartFor_ and change the EDC_DESC for the unique type
                If Left(_dyn.EdcDesc, 13) = "PageStartFor_" Then
                    ' The marker row is renamed to match the new type. Example: with new type 27,
                    ' 'PageStartFor_9' becomes 'PageStartFor_27'.
                    _dyn.EdcDesc = "PageStartFor_" & NewEDN_TYPE
                End If

                '' insert this control into type list
                Strsql = " INSERT INTO " & _clinicalUser & "EMR_DATAMAST (EDN_SLNO, "
                Strsql += "                          EDC_DESC, "
                Strsql += "                          EDN_TYPE, "
                Strsql += "                          EDN_ACTIVE, "
                Strsql += "                          EDC_USERCODE, "
                Strsql += "                          EDN_ORDER, "
                Strsql += "                          EDC_REPKEY, "
                If String.IsNullOrEmpty(_dyn.EdnParentTSlno) = False Then
                    Strsql += "                          EDN_PARENTSLNO, "
                End If
                Strsql += "                          EDC_CONTROLTYPE, "
                Strsql += "                          EDC_CONTROLDATA, "
                Strsql += "                          EMC_TYPE,EDC_MANDATORY,EDN_PARENTFORM,EDC_CONTROLSTYLE,EDC_CONTROLSCRIPT  "
                Strsql += " )"
                ' The new serial number, the new type and the remapped parent are written into the
                ' SQL text. All other values use ? markers.
                Strsql += "     VALUES (" & _dyn.EdnSlno & ", "
                Strsql += "             ?, "
                Strsql += "" & NewEDN_TYPE & ", "
                Strsql += "?,"
                Strsql += "?, "
                Strsql += "?,"
                Strsql += "?, "
                If String.IsNullOrEmpty(_dyn.EdnParentTSlno) = False Then
                    ' Finds the list entry whose old number (SelId) equals this control's old
                    ' parent, and uses that entry's new EdnSlno. A parent's SelId holds its old
                    ' number only once its own iteration has run, so parents must come before
                    ' their children in the list. No match makes (0) throw and rolls everything
                    ' back.
                    Dim _ParentCntrlId As Long = _dynMstrList.Where(Function(_DynTempDto) _DynTempDto.SelId = _dyn.EdnParentTSlno).Select(Function(_DynTempDto) _DynTempDto).ToList()(0).EdnSlno
                    Strsql += "" & _ParentCntrlId & ", "
                End If
                Strsql += "?, "
                Strsql += "?, "
                Strsql += "?,?,?,? "

                Strsql += ",?)"

                ' Twelve markers take, in order: description, active flag, user code, order,
                ' report key, control type, control data, page set type, mandatory, parent form,
                ' style and script. These match the column list, with the type and parent already
                ' written in as numbers.
                _sqlcmd.CommandText = Strsql
                _sqlcmd.Parameters.Clear()
                _sqlcmd.Parameters.AddWithValue("EdcDesc", _dyn.EdcDesc)
                _sqlcmd.Parameters.AddWithValue("EdnActive", _dyn.EdnActive & "")
                _sqlcmd.Parameters.AddWithValue("UserCode", _dyn.UserCode & "")
                _sqlcmd.Parameters.AddWithValue("EdnOrder", _dyn.EdnOrder & "")
                _sqlcmd.Parameters.AddWithValue("RepKey", _dyn.EdcRepKey)
                _sqlcmd.Parameters.AddWithValue("ControlType", _dyn.EdcControlType & "")
                _sqlcmd.Parameters.AddWithValue("ControlData", _dyn.EdcControlData)
                _sqlcmd.Parameters.AddWithValue("PageSetType", _dyn.EmcPageSetType & "")
                _sqlcmd.Parameters.AddWithValue("Mandatory", _dyn.EdcMandatory & "")
                _sqlcmd.Parameters.AddWithValue("ParentForm", _dyn.EdnParentForm & "")
                Dim _sqlparam As New OleDb.OleDbParameter("ControlStyle", _dyn.EdcControlStyle)
                _sqlcmd.Parameters.Add(_sqlparam)
                _sqlparam = New OleDb.OleDbParameter("ControlScript", _dyn.EdcControlScript)
                _sqlcmd.Parameters.Add(_sqlparam)
                _sqlcmd.ExecuteNonQuery()

                ' Template types that name a control by its old number are rewritten to its new
                ' one. Example: old 120 and new 501 turn EDNSLNO_120 into EDNSLNO_501, and
                ' EDNSLNO_120_1 into EDNSLNO_501_1. Templates that match no control keep their
                ' existing NewTemplateType.
                If IsNothing(EmrTemplateList) = False Then
                    For Each _eTList In EmrTemplateList
                        If _eTList.TemplateType = "EDNSLNO_" & _dyn.SelId Then
                            _eTList.NewTemplateType = "EDNSLNO_" & _dyn.EdnSlno
                        End If

                        If _eTList.TemplateType = "EDNSLNO_" & _dyn.SelId & "_1" Then
                            _eTList.NewTemplateType = "EDNSLNO_" & _dyn.EdnSlno & "_1"
                        End If
                    Next
                End If


            Next


            ' For each copied control, every script of the new page is searched for references to
            ' its old number, both bare after # and after the prefixes divLabel, divfor_,
            ' TextAreaFor_, TextBoxFor_ and chkForTextBox_, and these are replaced with the new
            ' number.
            For Each _dyn In _dynMstrList
                _sqlcmd.Parameters.Clear()
                Strsql = " UPDATE   " & _clinicalUser & "EMR_DATAMAST SET "
                ' ([^0-9]|$) requires a non-digit or end of text after the id, and \1 puts that
                ' character back. Example: with old 12 and new 501, "#12'" becomes "#501'" but
                ' "#123" is left alone.
                Strsql += " EDC_CONTROLSCRIPT = REGEXP_REPLACE(REGEXP_REPLACE(REGEXP_REPLACE(REGEXP_REPLACE(REGEXP_REPLACE(REGEXP_REPLACE(EDC_CONTROLSCRIPT,'#' || ? || '([^0-9]|$)','#' || ? || '\1'),'#divLabel' || ? || '([^0-9]|$)','#divLabel' || ? || '\1'),'#divfor_' || ? || '([^0-9]|$)','#divfor_' || ? || '\1'),'#TextAreaFor_' || ? || '([^0-9]|$)','#TextAreaFor_' || ? || '\1'),'#TextBoxFor_' || ? || '([^0-9]|$)','#TextBoxFor_' || ? || '\1'),'#chkForTextBox_' || ? || '([^0-9]|$)','#chkForTextBox_' || ? || '\1')  "
                ' The six pairs are added old first, then new, matching the '#' || old, '#' || new
                ' order of each REGEXP_REPLACE in the text, because binding is positional.
                For _ReplaceCount As Integer = 1 To 6
                    _sqlcmd.Parameters.AddWithValue("OldId", _dyn.SelId & "")
                    _sqlcmd.Parameters.AddWithValue("NewId", _dyn.EdnSlno & "")
                Next
                ' Only rows of the new type that have a script are rewritten, so the source page's
                ' scripts stay unchanged.
                Strsql += " WHERE EDN_TYPE='" & NewEDN_TYPE & "' AND lENGTH(EDC_CONTROLSCRIPT)>0 "
                _sqlcmd.CommandText = Strsql
                _sqlcmd.ExecuteNonQuery()
            Next

            '' If its a new module then create the module Id and add it into SUBMENU table and webmenu table
            If IsNewMenuGroup Then
                ' A new group takes the next NMAIN_MENU number for the module, exactly as in
                ' AddNewFormToWebMenu. That number replaces the SubMenuId argument, so the menu
                ' entry below is placed in the new group.
                _sqlcmd.Parameters.Clear()
                Strsql = "SELECT nvl(MAX(NMAIN_MENU)+1,'1') from SUBMENU where CMODULE=?"
                _sqlcmd.Parameters.AddWithValue("Module", _ModuleCode & "")
                _sqlcmd.CommandText = Strsql
                SubMenuId = _sqlcmd.ExecuteScalar

                _sqlcmd.Parameters.Clear()
                Strsql = "INSERT INTO SUBMENU"
                Strsql += "  (CMODULE,"
                Strsql += "  NMAIN_MENU,"
                Strsql += "  SUBMENU_NAME,"
                Strsql += "  ENTRY_REPORT,CMENU_TYPE)"
                Strsql += "  values("
                Strsql += "?,"
                _sqlcmd.Parameters.AddWithValue("Module", _ModuleCode & "")
                Strsql += "?,"
                _sqlcmd.Parameters.AddWithValue("MainMenu", SubMenuId & "")
                Strsql += "?,"
                ' The group and menu entry are named after the first control's report key, so the
                ' list must not be empty. An empty list makes _dynMstrList(0) throw, and the
                ' method returns 0.
                _sqlcmd.Parameters.AddWithValue("SubMenuName", _dynMstrList(0).EdcRepKey)
                Strsql += "'E',?)"
                _sqlcmd.Parameters.AddWithValue("MenuType", _MenuType & "")
                _sqlcmd.CommandText = Strsql
                _sqlcmd.ExecuteScalar
            End If

            '' IP/OP/IR 
            Dim _OPIP As String
            If _dynMstrList(0).EmcPageSetType = "I" Then
                _OPIP = "IP"
            ElseIf _dynMstrList(0).EmcPageSetType = "O" Then
                _OPIP = "OP"
            Else
                _OPIP = "OR"
            End If

            Dim _NewMenuId As String
            '' Add the menu into the webmenu table when a menu group id is available
            If Not String.IsNullOrEmpty(SubMenuId) Then

                '' Get the new menu Id
                _sqlcmd.Parameters.Clear()
                ' Next id: the largest first digit run among the module's NSUBMENU_IDs, plus one.
                ' Example: WP012 as the highest gives 13.
                Strsql = "Select nvl(max(to_number(regexp_substr(NSUBMENU_ID, '\d+')))+1,1) NEWID from WEBMENU WHERE NSUBMENU_ID like ?"
                _sqlcmd.Parameters.AddWithValue("Module", _ModuleCode & "%")
                _sqlcmd.CommandText = Strsql
                _NewMenuId = CStr(_sqlcmd.ExecuteScalar & "")
                ' An empty result falls back to 1. The integer is converted to the string "1" on
                ' assignment.
                If _NewMenuId = "" Then _NewMenuId = 1
                ' The number is left-padded with zeros to three characters and prefixed with the
                ' module. Example: WP and "13" give WP013.
                _NewMenuId = _ModuleCode & _NewMenuId.PadLeft(3, "0")


                _sqlcmd.Parameters.Clear()
                Strsql = " INSERT INTO WEBMENU "
                Strsql += "(CMODULE,"
                Strsql += "NMAIN_MENU,"
                Strsql += "NSUBMENU_ID,"
                Strsql += "NSUBMENU_NAME,"
                Strsql += "CMENU_URL,"
                Strsql += "NMENU_ORDER)"
                Strsql += "values"
                Strsql += "(?,"
                _sqlcmd.Parameters.AddWithValue("Module", _ModuleCode & "")
                Strsql += "?,"
                _sqlcmd.Parameters.AddWithValue("MainMenu", SubMenuId)
                Strsql += "?,"
                _sqlcmd.Parameters.AddWithValue("SubMenuId", _NewMenuId)
                Strsql += "?,"
                _sqlcmd.Parameters.AddWithValue("SubMenuName", _dynMstrList(0).EdcRepKey)
                ' Only the WP module gets a URL without the leading "../". All other modules get
                ' the parent-relative path.
                If _ModuleCode = "WP" Then
                    Strsql += "?,"
                    ' Only the title is URL-encoded, and spaces become plus signs. Example: "Pain
                    ' Score" appears as Title=Pain+Score. The other query values are appended as
                    ' given.
                    _sqlcmd.Parameters.AddWithValue("MenuUrl", "EMR/EMRIPDynamicPageGeneration.aspx?PageType=" & NewEDN_TYPE & "&Title=" & HttpUtility.UrlEncode(_dynMstrList(0).EdcRepKey) & "&Module=" & _ModuleCode & "&PageAction=" & _PageAction & "&SingleUse=" & _SingleUse & "&Maximise=" & _MaximizeOnLoad & "&PageFor=" & _OPIP)
                Else
                    Strsql += "?,"
                    _sqlcmd.Parameters.AddWithValue("MenuUrl", "../EMR/EMRIPDynamicPageGeneration.aspx?PageType=" & NewEDN_TYPE & "&Title=" & HttpUtility.UrlEncode(_dynMstrList(0).EdcRepKey) & "&Module=" & _ModuleCode & "&PageAction=" & _PageAction & "&SingleUse=" & _SingleUse & "&Maximise=" & _MaximizeOnLoad & "&PageFor=" & _OPIP)
                End If

                Strsql += "99999)"
                _sqlcmd.CommandText = Strsql
                _sqlcmd.ExecuteNonQuery()
            End If

            'Because of the Template slno conflict issues, the Templates code comes after the Form group and Menu follow on action

            'Add the templates of the reference page to the new form with their new template types
            If IsNothing(EmrTemplateList) = False Then

                ' Each template gets the next TMN_SLNO, one past the current highest. The rows
                ' inserted earlier in this loop count toward that highest, so numbers do not
                ' repeat within one import.
                For Each _eTemplateline In EmrTemplateList
                    _sqlcmd.Parameters.Clear()
                    Strsql = "Select nvl(max (TMN_SLNO),0)+1 from templatemast"
                    _sqlcmd.CommandText = Strsql
                    Dim NewTmlSlNo As Long = _sqlcmd.ExecuteScalar

                    Strsql = " insert into templatemast(TMN_SLNO, TMC_DESC, TMC_STATUS, TMC_TYPE, TMC_USCODE, TMD_EDDATE, TMC_MAINDESC) "
                    ' Each new template row is active ('Y') and carries the remapped type from the
                    ' control loop. User code and main description are empty.
                    Strsql += "values (" & NewTmlSlNo & ",?,'Y',?,'',sysdate,'') "
                    _sqlcmd.Parameters.AddWithValue("TemplateDesc", _eTemplateline.TemplateDescription)
                    _sqlcmd.Parameters.AddWithValue("TemplateType", _eTemplateline.NewTemplateType)
                    _sqlcmd.CommandText = Strsql
                    _sqlcmd.ExecuteNonQuery()

                Next

            End If

            _transaction.Commit()
            ' The new type is returned only after the commit, so callers can treat any non-zero
            ' value as a saved page.
            Return NewEDN_TYPE

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _transaction IsNot Nothing Then _transaction.Rollback()
            Return 0
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the script stored on one control row, found by serial number. On failure it returns
    ''' the empty string it started with.
    ''' </summary>
    Public Function FetchJavaScriptForEdit(_EdSlno As String) As String
        Dim _AppSettings As New AppSettings
        Dim _sqlcmd As OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        _sqlcmd = New OleDb.OleDbCommand
        Dim _Result As String = ""
        Dim _clinicalUser, Strsql As String
        Try

            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            Strsql = "SELECT EDC_CONTROLSCRIPT FROM " & _clinicalUser & " EMR_DATAMAST WHERE EDN_SLNO=?   "
            _sqlcmd.Parameters.AddWithValue("EdnSlno", _EdSlno & "")
            _sqlcmd.CommandText = Strsql
            _Result = _sqlcmd.ExecuteScalar
            _sqlcon.Close()
            Return _Result
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return _Result
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes a page-wide script onto the type's PageStartFor_ marker row, in the same way as
    ''' SaveCommonStyleForPage writes the style. Returns False for an empty page type or on failure.
    ''' </summary>
    Public Function SaveCommonScriptForPage(_pagetype As String, _ScriptData As String) As Boolean

        Dim _transaction As OleDb.OleDbTransaction
        Dim _sqlcmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim dtbl As New DataTable
        Try
            Dim _clinicalUser As String
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            _transaction = _sqlcon.BeginTransaction
            _sqlcmd.Transaction = _transaction

            If _pagetype <> "" Then


                Dim Strsql As String = " UPDATE " & _clinicalUser & "EMR_DATAMAST "
                Strsql += " SET "
                Strsql += "EDC_CONTROLSCRIPT=?   "

                Strsql += "WHERE  "
                Strsql += "EDN_TYPE=? "
                Strsql += "AND EDC_DESC='PageStartFor_' || ?  "

                ' Parameters go in as Script, PageType, PageStart, matching the three markers from
                ' left to right.
                Dim _sqlparam As New OleDb.OleDbParameter("Script", _ScriptData)
                _sqlcmd.Parameters.Add(_sqlparam)
                _sqlcmd.Parameters.AddWithValue("PageType", _pagetype)
                _sqlcmd.Parameters.AddWithValue("PageStart", _pagetype)
                _sqlcmd.CommandText = Strsql
                _sqlcmd.ExecuteNonQuery()
                _transaction.Commit()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _transaction IsNot Nothing Then _transaction.Rollback()
            Return False
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the script of a single row chosen by serial number. An empty serial number returns
    ''' False without updating.
    ''' </summary>
    Public Function SaveScriptForEdslno(_EdSlno As String, _ScriptData As String) As Boolean

        Dim _transaction As OleDb.OleDbTransaction
        Dim _sqlcmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim dtbl As New DataTable
        Try
            Dim _clinicalUser As String
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon
            _transaction = _sqlcon.BeginTransaction
            _sqlcmd.Transaction = _transaction
            If _EdSlno <> "" Then
                Dim Strsql As String = " UPDATE " & _clinicalUser & "EMR_DATAMAST "
                Strsql += " SET "
                Strsql += "EDC_CONTROLSCRIPT=?  "
                Strsql += "WHERE  "
                Strsql += "EDN_SLNO=? "
                _sqlcmd.CommandText = Strsql
                ' Setting CommandText before adding parameters is harmless. Only the order of the
                ' parameters matters: Script first, then EdnSlno.
                Dim _sqlparam As New OleDb.OleDbParameter("Script", _ScriptData)
                _sqlcmd.Parameters.Add(_sqlparam)
                _sqlcmd.Parameters.AddWithValue("EdnSlno", _EdSlno)
                _sqlcmd.ExecuteNonQuery()
                _transaction.Commit()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _transaction IsNot Nothing Then _transaction.Rollback()
            Return False
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the controls of the page or pages named as parent form on this type's PageStartFor_
    ''' marker row. Rows with no control type and the IMAGEEDITOR, OBJECT and PAGE types are left
    ''' out. An optional serial number narrows the result to one control.
    ''' </summary>
    Public Function GetControlsofPrior(_EdnType As String, Optional _EdnSlno As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _dtmenu As New DataTable
        Dim _sqlcmd As OleDb.OleDbCommand
        Dim _sqlcon As New OleDb.OleDbConnection
        _sqlcmd = New OleDb.OleDbCommand
        _dtmenu = New DataTable
        Dim _clinicalUser As String
        Dim Strsql As String = ""
        Try
            _clinicalUser = _AppSettings.GetClinicalUser
            _sqlcon.ConnectionString = _AppSettings.GetConnectionString
            _sqlcon.Open()
            _sqlcmd.Connection = _sqlcon

            Strsql = " SELECT EDN_SLNO,EDC_DESC,EDN_TYPE"
            Strsql = Strsql & "  FROM " & _clinicalUser & "EMR_DATAMAST "
            ' The subquery reads EDN_PARENTFORM from the marker row for this type. IN accepts that
            ' every matching marker row contributes its parent form.
            Strsql = Strsql & " WHERE EDN_TYPE IN (SELECT EDN_PARENTFORM FROM " & _clinicalUser & "EMR_DATAMAST WHERE EDC_DESC='PageStartFor_' || ?)"
            _sqlcmd.Parameters.AddWithValue("EdnType", _EdnType & "")
            Strsql = Strsql & " AND EDC_CONTROLTYPE NOT IN('IMAGEEDITOR','OBJECT','PAGE')"
            Strsql = Strsql & " AND EDC_CONTROLTYPE IS NOT NULL"
            If _EdnSlno <> "" Then
                ' This optional marker comes after the subquery's marker in the text, so EdnSlno
                ' is added after EdnType.
                Strsql = Strsql & " AND EDN_SLNO =? "
                _sqlcmd.Parameters.AddWithValue("EdnSlno", _EdnSlno)
            End If
            _sqlcmd.CommandText = Strsql
            Using _sqlreader As OleDb.OleDbDataReader = _sqlcmd.ExecuteReader
                _dtmenu.Load(_sqlreader)
            End Using
            _sqlcon.Close()
            Return _dtmenu
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlcmd.Dispose()
            _sqlcon.Dispose()
        End Try
    End Function

End Class
