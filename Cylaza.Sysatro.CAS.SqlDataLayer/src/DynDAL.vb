' Reads and writes configurable clinical checklist forms in an Oracle database: form masters,
' groups nested through a parent code and spread over pages, items with control types, per-patient
' entries with detail rows and audit log copies, and per-form tables built from item fields.
' AddForm, AddGroup and AddItem write the definitions, and LoadDyn and LoadItem read them back.
' LoadForm and LoadFormORA also overlay the saved values of one entry, identified by the serial
' number that the SaveDynamicForm methods allocate and return. Every public method opens its own
' connection from AppSettings and disposes its command and connection in Finally, so no connection
' or transaction outlives a call. Each write method runs in one transaction per call. Errors go to
' AppSettings.SaveTextToFile and are then mostly rethrown wrapped in a new Exception.
Imports System.Reflection
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports System.Globalization

''' <summary>
''' A new AppSettings is created in every method, and connection strings are read from it on each
''' call. GetConnectionString feeds the OleDb paths. GetConnectionStringForFunc feeds the
''' System.Data.OracleClient paths, which are chosen by Oraconn = "ORA" or used directly by
''' LoadFormORA and SaveDynamicFormOra.
''' </summary>
Public Class DynDAL
    ''' <summary>
    ''' Most methods overwrite this with AppSettings.GetClinicalUser on entry, so it holds whatever
    ''' the latest such call on this instance fetched.
    ''' </summary>
    Dim sClinicalUser As String = ""

#Region "Create Dynamic Form"
    ''' <summary>
    ''' Returns the forms with CKL_STATUS 'Y' as CK_CODE plus a display name, ordered by name.
    ''' Inactive forms never appear, and an empty table comes back when none are active.
    ''' </summary>
    Public Function LoadDynMaster() As DataTable
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim dt As New DataTable

        Dim str As String = ""

        Try
            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            sClinicalUser = appSett.GetClinicalUser

            objCommand.Connection = objConnection
            ' AddForm stores names upper-cased, and INITCAP turns them back into readable text,
            ' e.g. 'VITAL SIGNS' becomes 'Vital Signs'.
            str = " Select CK_CODE, initcap(CKL_NAME) CKL_NAME from CHECKLISTMASTER Where CKL_STATUS='Y' "
            str = str & "Order By CKL_NAME "
            objCommand.CommandText = str

            ' DataTable.Load reads the reader to its end. The Using block closes the reader before
            ' the connection is closed below.
            Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(sdrreader)
            End Using

            objConnection.Close()
            LoadDynMaster = dt

        Catch Exp As Exception
            ' This is the shared error path. The message combines class name, method name,
            ' exception text and the current request's RawUrl, so it assumes HttpContext.Current
            ' exists; outside a web request this line itself throws before the wrapped exception
            ' is raised.
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            ' The original exception travels as InnerException, and the caller sees this fixed
            ' text at the top level.
            Throw New Exception("Failed to Load Dynnamic Form Master", Exp)
        Finally
            ' Finally runs on success and failure alike. Dispose after an explicit Close is
            ' harmless, and it also covers the path where Open or the query threw.
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up one group's name by group code within one form. ExecuteScalar yields the first
    ''' column of the first row, so a group that does not match returns Nothing.
    ''' </summary>
    Public Function LoadFormGroup(ByVal FormGroupCode As String, ByVal FormCode As String) As String
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim str As String = ""
        Dim sResult As String

        Try
            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            sClinicalUser = appSett.GetClinicalUser

            objCommand.Connection = objConnection
            str = "  Select CKG_NAME from Checklistgroup where CKG_CODE=? And CK_CODE=?"
            objCommand.CommandText = str
            ' OleDb binds ? placeholders by position, not by the names given here, so the
            ' AddWithValue calls must stay in the order the ? marks appear. If(x, "") sends an
            ' empty string in place of Nothing.
            objCommand.Parameters.AddWithValue("CKG_CODE", If(FormGroupCode, ""))
            objCommand.Parameters.AddWithValue("CK_CODE", If(FormCode, ""))
            sResult = objCommand.ExecuteScalar
            objConnection.Close()
            LoadFormGroup = sResult

        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to  LoadFormGroup", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a form page's group tree with each group's item definitions and no entered values.
    ''' Groups with CKG_STATUS 'Y' on the given page are walked from the root groups down through
    ''' their children, and each item row appears under its group. Oraconn "ORA" switches
    ''' connecting, binding and disposing to System.Data.OracleClient; any other value uses OleDb.
    ''' </summary>
    Public Function LoadDyn(ByVal PageNo As String, ByVal ChecklistCode As String, Optional ByVal Oraconn As String = "") As DataTable
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim objOraConnection As New OracleClient.OracleConnection
        Dim objOraCommand As New OracleClient.OracleCommand
        Dim dt As New DataTable
        Dim str As String = ""

        Try
            ' The same Oraconn test is repeated when building the SQL, binding parameters, reading
            ' and disposing, so all of these places must agree on the provider chosen here.
            If Oraconn = "ORA" Then
                objOraConnection.ConnectionString = appSett.GetConnectionStringForFunc
                objOraConnection.Open()
                objOraCommand.Connection = objOraConnection
            Else
                objConnection.ConnectionString = appSett.GetConnectionString
                objConnection.Open()
                objCommand.Connection = objConnection
            End If
            sClinicalUser = appSett.GetClinicalUser

            ' nvl(A.CD_CODE,' ') gives a single space as item code for a group with no items; such
            ' groups survive because of the outer join below. The shtml and sVisible columns are
            ' constants ('' and 'False') added to every row.
            str = "  Select B.CK_CODE,B.CKG_CODE,B.CKG_NAME,nvl(A.CD_CODE,' ') CD_CODE,A.CKD_CONTROL_TYPE,"
            str = str & "A.CKD_COMBO_ENTRY,A.CKD_ORDER,A.CKD_DESC,A.CKD_OTHER,A.CKD_OTHERCAPTION,"
            str = str & "'' shtml,'False' sVisible, "
            ' LEVEL is the depth produced by CONNECT BY: 1 for a root group, 2 for its child, 3
            ' for a grandchild, and so on.
            str = str & " B.CPARENT_GROUP,level "
            ' A.CKG_CODE(+)=B.CKG_CODE is Oracle outer-join syntax. Every group row is kept even
            ' when Checklistdetl has no item for it, and the A columns are then null.
            str = str & "From Checklistdetl A,Checklistgroup B Where A.CKG_CODE(+)=B.CKG_CODE "
            ' The placeholder style is chosen per provider so one text works for both: :CK_CODE
            ' for OracleClient, which binds by name, and ? for OleDb, which binds by position.
            str = str & "AND B.CK_CODE=" & If(Oraconn = "ORA", ":CK_CODE", "?") & " "
            str = str & " AND NPAGENO=" & If(Oraconn = "ORA", ":NPAGENO", "?") & " AND CKG_STATUS='Y' START WITH  "
            ' START WITH picks groups without a parent, and CONNECT BY PRIOR attaches each group
            ' whose CPARENT_GROUP equals a reached group's CKG_CODE. A group whose parent code
            ' names no existing group is therefore never reached.
            str = str & "B.CPARENT_GROUP is null CONNECT BY PRIOR B.CKG_CODE = B.CPARENT_GROUP "
            ' ORDER SIBLINGS BY sorts only among rows that share a parent. CKG_ORDER and CKD_ORDER
            ' set the order within each level, while children still follow directly after their
            ' parent.
            str = str & " order SIBLINGS by B.CKG_ORDER,A.CKD_ORDER"

            If Oraconn = "ORA" Then
                objOraCommand.CommandText = str
                ' OracleClient matches parameters by name, so these names must equal the :names in
                ' the SQL text.
                objOraCommand.Parameters.AddWithValue("CK_CODE", If(ChecklistCode, ""))
                objOraCommand.Parameters.AddWithValue("NPAGENO", If(PageNo, ""))
                Using sdrreader As OracleClient.OracleDataReader = objOraCommand.ExecuteReader()
                    dt.Load(sdrreader)
                End Using
                objOraConnection.Close()
            Else
                objCommand.CommandText = str
                objCommand.Parameters.AddWithValue("CK_CODE", If(ChecklistCode, ""))
                objCommand.Parameters.AddWithValue("NPAGENO", If(PageNo, ""))
                Using sdrreader As Data.OleDb.OleDbDataReader = objCommand.ExecuteReader()
                    dt.Load(sdrreader)
                End Using
                objConnection.Close()
            End If
            LoadDyn = dt
        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Load Dynnamic Form ", Exp)
        Finally
            If Oraconn = "ORA" Then
                objOraCommand.Dispose()
                objOraConnection.Dispose()
            Else
                objCommand.Dispose()
                objConnection.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lists the distinct page numbers used by a form's groups, each with a label built in SQL;
    ''' NPAGENO 2 gives CPAGENAME 'Page 2'. Groups without a page number are left out, so a form
    ''' whose groups all lack pages returns an empty table.
    ''' </summary>
    Public Function LoadPages(ByVal FormCode As String) As DataTable
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim str As String = ""

        Try
            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            sClinicalUser = appSett.GetClinicalUser

            objCommand.Connection = objConnection
            str = " Select distinct NPAGENO,'Page ' || NPAGENO CPAGENAME "
            str = str & "From checklistgroup Where CK_CODE=? "
            str = str & " AND NPAGENO IS NOT NULL Order By NPAGENO"
            objCommand.CommandText = str
            objCommand.Parameters.AddWithValue("CK_CODE", If(FormCode, ""))

            Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(sdrreader)
            End Using

            objConnection.Close()
            LoadPages = dt

        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Load LoadPages ", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gives the same list as LoadPages, but a row for page 1 is always unioned in and DISTINCT
    ''' folds it into an existing page 1. Groups on pages 2 and 3 yield 1, 2, 3, and a form with no
    ''' paged groups still yields page 1. This matches LoadForm, which puts unpaged groups on page 1
    ''' through nvl(NPAGENO,1).
    ''' </summary>
    Public Function LoadPages1(ByVal FormCode As String) As DataTable
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim str As String = ""

        Try
            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            sClinicalUser = appSett.GetClinicalUser

            objCommand.Connection = objConnection
            str = "  Select distinct NPAGENO,CPAGENAME From( "
            str = str & " Select NPAGENO,'Page ' || NPAGENO CPAGENAME From checklistgroup Where CK_CODE=?  "
            str = str & " AND NPAGENO IS NOT NULL  "
            ' Dual is Oracle's one-row table, used here only to produce the fixed page-1 row.
            str = str & " Union All Select 1 NPAGENO,'Page 1' CPAGENAME From Dual)  Order By NPAGENO "
            objCommand.CommandText = str
            objCommand.Parameters.AddWithValue("CK_CODE", If(FormCode, ""))

            Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(sdrreader)
            End Using

            objConnection.Close()
            LoadPages1 = dt

        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Load LoadPages1 ", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of one item definition. CD_CODE is matched together with CK_CODE, so an
    ''' item code belonging to another form gives an empty table.
    ''' </summary>
    Public Function LoadItem(ByVal FormCode As String, ByVal FormDetCode As String) As DataTable
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim str As String = ""

        Try
            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            sClinicalUser = appSett.GetClinicalUser

            objCommand.Connection = objConnection
            str = " Select * from Checklistdetl Where CD_CODE=? And CK_CODE=?  "
            objCommand.CommandText = str
            objCommand.Parameters.AddWithValue("CD_CODE", If(FormDetCode, ""))
            objCommand.Parameters.AddWithValue("CK_CODE", If(FormCode, ""))

            Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(sdrreader)
            End Using

            objConnection.Close()
            LoadItem = dt

        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Load LoadItem ", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts saved entries per form for one patient, limited to forms whose CKC_TYPE equals
    ''' PatType. pt_no and CKC_TYPE appear in GROUP BY but are fixed by the WHERE, so there is one
    ''' row per form; three entries of one form give cnt 3. Forms the patient has no entry for do
    ''' not appear. This method does not refresh sClinicalUser.
    ''' </summary>
    Public Function GetDynFormCount(ByVal Pt_no As String, ByVal PatType As String) As DataTable
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim str As String = ""

        Try
            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()

            objCommand.Connection = objConnection
            str = "  Select IPCHECKLISTMST.CK_CODE, CKL_NAME,count(pt_no) as cnt "
            str = str & "from CHECKLISTMASTER, IPCHECKLISTMST where  CHECKLISTMASTER.ck_code=IPCHECKLISTMST.ck_code and CKC_TYPE=? "
            str = str & " and pt_no=? group by IPCHECKLISTMST.CK_CODE,CKL_NAME,pt_no,CKC_TYPE   "
            objCommand.CommandText = str
            objCommand.Parameters.AddWithValue("CKC_TYPE", If(PatType, ""))
            objCommand.Parameters.AddWithValue("PT_NO", If(Pt_no, ""))

            Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(sdrreader)
            End Using

            objConnection.Close()
            GetDynFormCount = dt

        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Load GetDynFormCount ", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the items of one form flat, without groups, in CKD_ORDER order. ROW_NUMBER numbers Sl
    ''' from 1 in that same order, so items with orders 5, 10 and 20 get Sl 1, 2 and 3. The join to
    ''' the master is outer, so items are still listed when their form master row is absent.
    ''' </summary>
    Public Function LoadDynForm(ByVal FormCode As String, Optional ByVal Oraconn As String = "") As DataTable
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim objOraConnection As New OracleClient.OracleConnection
        Dim objOraCommand As New OracleClient.OracleCommand

        Dim dt As New DataTable
        Dim str As String = ""

        Try
            If Oraconn = "ORA" Then
                objOraConnection.ConnectionString = appSett.GetConnectionStringForFunc
                objOraConnection.Open()
                objOraCommand.Connection = objOraConnection
            Else
                objConnection.ConnectionString = appSett.GetConnectionString
                objConnection.Open()
                objCommand.Connection = objConnection
            End If
            sClinicalUser = appSett.GetClinicalUser

            str = "Select ROW_NUMBER() OVER(ORDER BY A.CKD_ORDER ASC) AS Sl, A.CD_CODE,A.CK_CODE,"
            str = str & " A.CKD_ORDER as CKD_ORDER,initcap(A.CKD_DESC) as CKD_DESC,"
            ' The INITCAP(B.CKL_NAME) expression has no alias, so the DataTable column takes its
            ' name from the expression text as the reader reports it.
            str = str & "A.CKD_CONTROL_TYPE,A.CKD_COMBO_ENTRY,initcap(B.CKL_NAME) "
            str = str & " from CHECKLISTDETL A,CHECKLISTMASTER B "
            str = str & " Where  A.CK_CODE=" & If(Oraconn = "ORA", ":CK_CODE", "?") & " AND A.CK_CODE = B.CK_CODE(+) "
            str = str & " Order by A.CKD_ORDER"

            If Oraconn = "ORA" Then
                objOraCommand.CommandText = str
                objOraCommand.Parameters.AddWithValue("CK_CODE", If(FormCode, ""))
                Using sdrreader As OracleClient.OracleDataReader = objOraCommand.ExecuteReader()
                    dt.Load(sdrreader)
                End Using
                objOraConnection.Close()
            Else
                objCommand.CommandText = str
                objCommand.Parameters.AddWithValue("CK_CODE", If(FormCode, ""))
                Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                    dt.Load(sdrreader)
                End Using
                objConnection.Close()
            End If
            LoadDynForm = dt

        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Load LoadDynForm()", Exp)
        Finally
            If Oraconn = "ORA" Then
                objOraCommand.Dispose()
                objOraConnection.Dispose()
            Else
                objCommand.Dispose()
                objConnection.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns demographics for one admission: the IPADMISS row for IpNo is joined to its PATIENT
    ''' row. Bed number and salutation alias are outer-joined, so a patient without a bed or
    ''' salutation is still returned. Age comes back as three separate number columns.
    ''' </summary>
    Public Function LoadPatientDet(ByVal IpNo As String) As DataTable
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim str As String = ""

        Try
            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            sClinicalUser = appSett.GetClinicalUser

            objCommand.Connection = objConnection
            ' DECODE maps M, F, T and O to words. Any other code, including null, falls through to
            ' the final default 'Other'.
            str = " Select A.PTC_PTNAME,A.PT_NO,Decode(A.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX, "
            str = str & "A.PTN_MONTHAGE,A.PTN_YEARAGE,A.PTN_DAYAGE,D.BDC_NO,E.SAC_ALIAS  "
            str = str & "From PATIENT A,IPADMISS B,BED D,Salutation E  "
            str = str & "where B.IP_NO=? And B.BD_CODE=D.BD_CODE(+) And A.SA_CODE=E.SA_CODE(+) "
            str = str & "And A.PT_NO=B.PT_NO "
            objCommand.CommandText = str
            objCommand.Parameters.AddWithValue("IP_NO", If(IpNo, ""))

            Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(sdrreader)
            End Using

            objConnection.Close()
            LoadPatientDet = dt

        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Load LoadPatientDet()", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a display-ready name, sex and age for either an admission or a visit. With PatType
    ''' "IP" the number is matched against IPADMISS.IP_NO, and name, sex and age are read from
    ''' IPADMISS itself together with the bed number. Any other PatType matches visitdetl.VSC_SLNO
    ''' and reads PATIENT. The single parameter named SLNO fills whichever placeholder the chosen
    ''' query has.
    ''' </summary>
    Public Function LoadPatientDet1(ByVal Visitslno As String, Optional ByVal PatType As String = "") As DataTable
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim str As String = ""

        Try
            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            sClinicalUser = appSett.GetClinicalUser

            objCommand.Connection = objConnection
            If PatType = "IP" Then
                ' The salutation alias is prefixed with a space. Oracle treats a null in || as
                ' empty, so a patient without a salutation gets a name that starts with one space.
                str = " Select E.SAC_ALIAS || ' ' || B.PTC_PTNAME PTC_PTNAME,B.PT_NO,Decode(B.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX, "
                ' Each DECODE drops a part that is 0 or null. Years 5, months 0 and days 3 give '5
                ' Years 3 Days ' with a trailing space, and all three zero give an empty age.
                str = str & "DECODE (B.PTN_YEARAGE, 0, '', null, '', B.PTN_YEARAGE || ' Years ')|| DECODE (B.PTN_MONTHAGE, 0, '',null, '', B.PTN_MONTHAGE || ' Months ')|| DECODE (B.PTN_DAYAGE, 0, '',null, '', B.PTN_DAYAGE || ' Days ') Age,"
                str = str & "D.BDC_NO,E.SAC_ALIAS  "
                str = str & "From IPADMISS B,BED D,Salutation E  "
                str = str & "where   B.BD_CODE=D.BD_CODE(+) And B.SA_CODE=E.SA_CODE(+) "
                str = str & " And B.IP_NO=? "
            Else
                str = "  Select E.SAC_ALIAS || ' ' || A.PTC_PTNAME PTC_PTNAME,A.PT_NO,Decode(A.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX,  "
                str = str & "DECODE (A.PTN_YEARAGE, 0, '', null, '', A.PTN_YEARAGE || ' Years ')|| DECODE (A.PTN_MONTHAGE, 0, '',null, '', A.PTN_MONTHAGE || ' Months ')|| DECODE (A.PTN_DAYAGE, 0, '',null, '', A.PTN_DAYAGE || ' Days ') Age, "
                str = str & "E.SAC_ALIAS   "
                str = str & "From PATIENT A,Salutation E,visitdetl O  "
                str = str & "where    A.SA_CODE=E.SA_CODE(+)  "
                str = str & "And A.PT_NO=O.PT_NO  "
                str = str & "AND O.VSC_SLNO=? "
            End If
            objCommand.CommandText = str
            objCommand.Parameters.AddWithValue("SLNO", If(Visitslno, ""))

            Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(sdrreader)
            End Using

            objConnection.Close()
            LoadPatientDet1 = dt

        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Load LoadPatientDet1()", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Oracle-only form of LoadForm. It returns a page's group tree with each item's definition
    ''' plus, for the entry given by IncSlno, patient and TbSlno, the saved value and any saved
    ''' overrides. Unlike LoadForm, the TB_SLNO filter and its parameter are always present.
    ''' </summary>
    Public Function LoadFormORA(ByVal DynDto As DynDto) As DataTable
        Dim appSett As New AppSettings
        Dim objOraConnection As New OracleClient.OracleConnection
        Dim objOraCommand As New OracleClient.OracleCommand

        Dim dt As New DataTable
        Dim str As String = ""

        Try
            objOraConnection.ConnectionString = appSett.GetConnectionStringForFunc
            objOraConnection.Open()
            sClinicalUser = appSett.GetClinicalUser

            objOraCommand.Connection = objOraConnection

            ' The inner view pairs the IPCHECKLISTMST and IPCHECKLISTDET rows of one entry. The
            ' outer join A.CD_CODE = data.Cd_CODE(+) keeps every item of the page, so an item
            ' without a saved row shows its definition with a null ICC_VALUE. Each DECODE prefers
            ' the entry's saved copy of description, control type and other-caption, and falls
            ' back to the definition when the saved one is empty. IncSlno is written into the text
            ' as a quoted literal rather than bound.
            str = "  SELECT B.CK_CODE,  " _
              & "                  B.CKG_CODE, B.CKG_NAME,A.CKD_DESC, A.CD_CODE, A.CKD_CONTROL_TYPE,  " _
              & "                  A.CKD_COMBO_ENTRY, A.CKD_ORDER, '' shtml,  " _
              & "                  'False' sVisible,    '' VALUE,  " _
              & "                  B.CPARENT_GROUP,   LEVEL,initcap(E.CKL_NAME) CKL_NAME,  " _
              & "                  DECODE (data.CKD_OTHER, '', A.CKD_OTHER, data.CKD_OTHER) CKD_OTHER," _
              & "                  DECODE (data.CKD_OTHERCAPTION, '', A.CKD_OTHERCAPTION, data.CKD_OTHERCAPTION) CKD_OTHERCAPTION," _
              & "                  decode(data.CKD_DESC,'',A.CKD_DESC,data.CKD_DESC) item,  " _
              & "                  decode(data.CKD_CONTROL_TYPE,'',A.CKD_CONTROL_TYPE,data.CKD_CONTROL_TYPE) CONTROLTYPE,  " _
              & "                data.CKD_VALUES CKD_VALUES,A.CKD_COMBO_ENTRY Answers, " _
              & "                  Data.ICC_VALUE, Data.CKD_OTHERVALUE,Data.PT_NO,Data.ICD_ENTDATE,E.ckc_type  " _
              & "             FROM Checklistdetl A,  " _
              & "                  Checklistgroup B,  " _
              & "                  (   Select * from   " _
              & "                  IPCHECKLISTMST C,  " _
              & "                  IPCHECKLISTDET D  " _
              & "                  where C.ICN_SLNO   =D.ICN_SLNO  " _
              & "                  AND C.PT_NO(+) = :PT_NO  " _
              & "                  AND C.ICN_SLNO(+) = '" & DynDto.IncSlno & "'" _
              & "                  AND C.TB_SLNO = :TB_SLNO" _
              & "                  ) data,  " _
              & "                  Checklistmaster E" _
              & "            WHERE     A.CKG_CODE(+) = B.CKG_CODE AND B.CK_CODE=E.CK_CODE " _
              & "                  AND B.CK_CODE = :CK_CODE  " _
              & "                  AND CKG_STATUS = 'Y' " _
              & "                  AND nvl(NPAGENO,1)=:NPAGENO" _
              & "                  AND A.CD_CODE =data.Cd_CODE(+)  " _
              & "       START WITH B.CPARENT_GROUP IS NULL  " _
              & "       CONNECT BY PRIOR B.CKG_CODE = B.CPARENT_GROUP  " _
              & "    ORDER SIBLINGS BY B.CKG_ORDER, A.CKD_ORDER   "


            objOraCommand.CommandText = str
            objOraCommand.Parameters.AddWithValue("PT_NO", If(DynDto.PatientNo, ""))
            objOraCommand.Parameters.AddWithValue("TB_SLNO", If(DynDto.TbSlno, ""))
            objOraCommand.Parameters.AddWithValue("CK_CODE", If(DynDto.FormCode, ""))
            objOraCommand.Parameters.AddWithValue("NPAGENO", If(DynDto.PageNo, ""))
            Using sdrreader As OracleClient.OracleDataReader = objOraCommand.ExecuteReader()
                dt.Load(sdrreader)
            End Using
            objOraConnection.Close()

            LoadFormORA = dt

        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Load LoadForm()", Exp)
        Finally
            objOraCommand.Dispose()
            objOraConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns one page of a form with an entry's saved data merged in. The SQL matches
    ''' LoadFormORA, but the provider follows Oraconn and the TB_SLNO filter is added only when
    ''' TbSlno is set. An IncSlno that matches no entry leaves the inner view empty, so every item
    ''' comes back with its definition only.
    ''' </summary>
    Public Function LoadForm(ByVal DynDto As DynDto, Optional ByVal Oraconn As String = "") As DataTable
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim objOraConnection As New OracleClient.OracleConnection
        Dim objOraCommand As New OracleClient.OracleCommand

        Dim dt As New DataTable
        Dim str As String = ""

        Try
            If Oraconn = "ORA" Then
                objOraConnection.ConnectionString = appSett.GetConnectionStringForFunc
                objOraConnection.Open()
                objOraCommand.Connection = objOraConnection
            Else
                objConnection.ConnectionString = appSett.GetConnectionString
                objConnection.Open()
                objCommand.Connection = objConnection
            End If
            sClinicalUser = appSett.GetClinicalUser


            ' Items edited after an entry was saved still show the labels and control type stored
            ' with the entry, because the DECODE columns prefer the entry's copies over
            ' Checklistdetl.
            str = "  SELECT B.CK_CODE,  " _
                & "                  B.CKG_CODE, B.CKG_NAME,A.CKD_DESC, A.CD_CODE, A.CKD_CONTROL_TYPE,  " _
                & "                  A.CKD_COMBO_ENTRY, A.CKD_ORDER, '' shtml,  " _
                & "                  'False' sVisible,    '' VALUE,  " _
                & "                  B.CPARENT_GROUP,   LEVEL,initcap(E.CKL_NAME) CKL_NAME,  " _
                & "                  DECODE (data.CKD_OTHER, '', A.CKD_OTHER, data.CKD_OTHER) CKD_OTHER," _
                & "                  DECODE (data.CKD_OTHERCAPTION, '', A.CKD_OTHERCAPTION, data.CKD_OTHERCAPTION) CKD_OTHERCAPTION," _
                & "                  decode(data.CKD_DESC,'',A.CKD_DESC,data.CKD_DESC) item,  " _
                & "                  decode(data.CKD_CONTROL_TYPE,'',A.CKD_CONTROL_TYPE,data.CKD_CONTROL_TYPE) CONTROLTYPE,  " _
                & "                data.CKD_VALUES CKD_VALUES,A.CKD_COMBO_ENTRY Answers, " _
                & "                  Data.ICC_VALUE, Data.CKD_OTHERVALUE,Data.PT_NO,Data.ICD_ENTDATE,E.ckc_type  " _
                & "             FROM Checklistdetl A,  " _
                & "                  Checklistgroup B,  " _
                & "                  (   Select * from   " _
                & "                  IPCHECKLISTMST C,  " _
                & "                  IPCHECKLISTDET D  " _
                & "                  where C.ICN_SLNO   =D.ICN_SLNO  " _
                & "                  AND C.PT_NO(+) = " & If(Oraconn = "ORA", ":PT_NO", "?") & "  " _
                & "                  AND C.ICN_SLNO(+) = '" & DynDto.IncSlno & "'"
            ' The filter text and its parameter are added under the same condition. OleDb binds by
            ' position, so adding one without the other would shift CK_CODE and NPAGENO onto the
            ' wrong placeholders.
            If DynDto.TbSlno <> Nothing Then
                str = str & "                  AND C.TB_SLNO = " & If(Oraconn = "ORA", ":TB_SLNO", "?")
            End If
            ' nvl(NPAGENO,1) places groups with no page number on page 1, which matches the page
            ' list from LoadPages1.
            str = str & "                  ) data,  " _
              & "                  Checklistmaster E" _
              & "            WHERE     A.CKG_CODE(+) = B.CKG_CODE AND B.CK_CODE=E.CK_CODE " _
              & "                  AND B.CK_CODE = " & If(Oraconn = "ORA", ":CK_CODE", "?") & "  " _
              & "                  AND CKG_STATUS = 'Y' " _
              & "                  AND nvl(NPAGENO,1)=" & If(Oraconn = "ORA", ":NPAGENO", "?") _
              & "                  AND A.CD_CODE =data.Cd_CODE(+)  " _
              & "       START WITH B.CPARENT_GROUP IS NULL  " _
              & "       CONNECT BY PRIOR B.CKG_CODE = B.CPARENT_GROUP  " _
              & "    ORDER SIBLINGS BY B.CKG_ORDER, A.CKD_ORDER   "
            If Oraconn = "ORA" Then
                objOraCommand.CommandText = str
                ' The binding order here is PT_NO, the optional TB_SLNO, CK_CODE, then NPAGENO,
                ' which is the order the placeholders appear in the text.
                objOraCommand.Parameters.AddWithValue("PT_NO", If(DynDto.PatientNo, ""))
                If DynDto.TbSlno <> Nothing Then objOraCommand.Parameters.AddWithValue("TB_SLNO", DynDto.TbSlno)
                objOraCommand.Parameters.AddWithValue("CK_CODE", If(DynDto.FormCode, ""))
                objOraCommand.Parameters.AddWithValue("NPAGENO", If(DynDto.PageNo, ""))
                Using sdrreader As OracleClient.OracleDataReader = objOraCommand.ExecuteReader()
                    dt.Load(sdrreader)
                End Using
                objOraConnection.Close()
            Else
                objCommand.CommandText = str
                objCommand.Parameters.AddWithValue("PT_NO", If(DynDto.PatientNo, ""))
                If DynDto.TbSlno <> Nothing Then objCommand.Parameters.AddWithValue("TB_SLNO", DynDto.TbSlno)
                objCommand.Parameters.AddWithValue("CK_CODE", If(DynDto.FormCode, ""))
                objCommand.Parameters.AddWithValue("NPAGENO", If(DynDto.PageNo, ""))
                Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                    dt.Load(sdrreader)
                End Using
                objConnection.Close()
            End If

            LoadForm = dt

        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Load LoadForm()", Exp)
        Finally
            If Oraconn = "ORA" Then
                objOraCommand.Dispose()
                objOraConnection.Dispose()
            Else
                objCommand.Dispose()
                objConnection.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Only reads: it returns the CKG_CODE of each group on the given page of a form, and an empty
    ''' table when that page has no groups yet.
    ''' </summary>
    Public Function AddPages(ByVal ChecklistCode As String, ByVal PageNo As String) As DataTable
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim str As String = ""

        Try
            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            sClinicalUser = appSett.GetClinicalUser

            objCommand.Connection = objConnection
            str = " Select CKG_CODE from checklistgroup Where CK_CODE="
            str = str & "? And NPAGENO=?"
            objCommand.CommandText = str
            objCommand.Parameters.AddWithValue("CK_CODE", If(ChecklistCode, ""))
            objCommand.Parameters.AddWithValue("NPAGENO", If(PageNo, ""))

            Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(sdrreader)
            End Using

            objConnection.Close()
            AddPages = dt

        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Load AddPages ", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Creates one form master row in its own transaction and returns True. The name is stored
    ''' trimmed and upper-cased, with status 'Y', the user code and the given type. A failure rolls
    ''' back and rethrows, so the method never returns False.
    ''' </summary>
    Public Function AddForm(ByVal formName As String, ByVal UserCode As String, Optional ByVal Formtype As String = "") As Boolean
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim objOleDBTransaction As Data.OleDb.OleDbTransaction
        Dim objclassDbFunctions As New ClassDbFunctions
        Dim str As String = ""
        Dim strCheckListCode As String
        Try
            sClinicalUser = appSett.GetClinicalUser

            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            objOleDBTransaction = objConnection.BeginTransaction()
            objCommand.Transaction = objOleDBTransaction

            ' The new CK_CODE comes from ClassDbFunctions.GetMasterMaxNo, called with the
            ' upper-cased name, table, key column and 4 before the insert. A Nothing formName
            ' throws here, before any write.
            strCheckListCode = objclassDbFunctions.GetMasterMaxNo(formName.ToUpper, "CHECKLISTMASTER", "CK_CODE", 4, "")
            str = "Insert Into CHECKLISTMASTER (CK_CODE,CKL_NAME,CKL_STATUS,US_CODE,CKC_TYPE) Values ("
            str = str & "?,?,'Y',?,?)"
            objCommand.CommandText = str
            objCommand.Parameters.AddWithValue("CK_CODE", If(strCheckListCode, ""))
            objCommand.Parameters.AddWithValue("CKL_NAME", formName.Trim().ToUpper)
            objCommand.Parameters.AddWithValue("US_CODE", If(UserCode, ""))
            objCommand.Parameters.AddWithValue("CKC_TYPE", If(Formtype, ""))
            objCommand.ExecuteNonQuery()
            objOleDBTransaction.Commit()
            objConnection.Close()
            AddForm = True

        Catch Exp As Exception
            ' The transaction variable is still Nothing when Open or BeginTransaction failed,
            ' hence the check before Rollback.
            If objOleDBTransaction IsNot Nothing Then objOleDBTransaction.Rollback()
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Save AddForm.", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a group. With a FormGroupCode it renames that group; otherwise it creates one with a
    ''' new code, status 'Y', parent, form, order, user and page. VB compares Nothing equal to "",
    ''' so a Nothing code also takes the insert path.
    ''' </summary>
    Public Function AddGroup(ByVal _dynDto As DynDto) As Boolean
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim objOleDBTransaction As Data.OleDb.OleDbTransaction
        Dim objclassDbFunctions As New ClassDbFunctions
        Dim str As String = ""

        Try
            sClinicalUser = appSett.GetClinicalUser

            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            objOleDBTransaction = objConnection.BeginTransaction()
            objCommand.Transaction = objOleDBTransaction

            If _dynDto.FormGroupCode <> "" Then
                ' The rename matches on CKG_CODE alone and changes only the name; parent, order
                ' and page stay as they were.
                str = "Update CHECKLISTGROUP set CKG_NAME=? Where CKG_CODE=?"
                objCommand.Parameters.AddWithValue("CKG_NAME", _dynDto.FormGroupName.Trim())
                objCommand.Parameters.AddWithValue("CKG_CODE", _dynDto.FormGroupCode)
            Else
                ' The generated code is written back into _dynDto.FormGroupCode before the insert
                ' binds it.
                _dynDto.FormGroupCode = objclassDbFunctions.GetMasterMaxNo(_dynDto.FormGroupName.Trim().ToUpper, "CHECKLISTGROUP", "CKG_CODE", 4, "")
                str = " Insert Into CHECKLISTGROUP (CKG_CODE,CKG_NAME,CKG_STATUS,CPARENT_GROUP,CK_CODE,CKG_ORDER,US_CODE,NPAGENO) "
                str = str & "Values(?,?,'Y',?,"
                str = str & " ?, ?, ?,?)"
                objCommand.Parameters.AddWithValue("CKG_CODE", If(_dynDto.FormGroupCode, ""))
                objCommand.Parameters.AddWithValue("CKG_NAME", If(_dynDto.FormGroupName, ""))
                ' parentGroupCode is trimmed without a Nothing guard, so a Nothing parent throws
                ' and the transaction rolls back.
                objCommand.Parameters.AddWithValue("CPARENT_GROUP", _dynDto.parentGroupCode.Trim)
                objCommand.Parameters.AddWithValue("CK_CODE", If(_dynDto.FormCode, ""))
                objCommand.Parameters.AddWithValue("CKG_ORDER", If(_dynDto.FormGroupOrder, ""))
                objCommand.Parameters.AddWithValue("US_CODE", If(_dynDto.UserCode, ""))
                objCommand.Parameters.AddWithValue("NPAGENO", If(_dynDto.PageNo, ""))
            End If

            ' CommandText is set after either branch, so both paths share one ExecuteNonQuery and
            ' one commit.
            objCommand.CommandText = str
            objCommand.ExecuteNonQuery()
            objOleDBTransaction.Commit()

            objConnection.Close()
            AddGroup = True

        Catch Exp As Exception
            If objOleDBTransaction IsNot Nothing Then objOleDBTransaction.Rollback()
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Save AddGroup.", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stores one filled-in entry through OleDb, all in one transaction. With IncSlno 0 it
    ''' allocates the next serial number and inserts the master row dated by EntryDate; it then
    ''' inserts one detail row per item. Existing detail rows are not removed first, so calling it
    ''' again for the same IncSlno adds rows beside the old ones. It returns the serial number as a
    ''' string, and the ByRef DTO carries the new IncSlno back to the caller.
    ''' </summary>
    Public Function SaveDynamicForm(ByRef _DynDtoMast As DynDto, ByRef _DynDtoMastDet As List(Of DynDto)) As String
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim objTransaction As Data.OleDb.OleDbTransaction
        Dim objclassDbFunctions As New ClassDbFunctions
        Dim str As String = ""

        Try
            sClinicalUser = appSett.GetClinicalUser

            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            objTransaction = objConnection.BeginTransaction()
            objCommand.Transaction = objTransaction

            If _DynDtoMast.IncSlno = 0 Then
                ' The next serial number is one above the highest in IPCHECKLISTMST, read inside
                ' the transaction just opened; a highest value of 41 gives 42.
                str = " Select Max(Nvl(ICN_SLNO,0))+1 ICN_SLNO From IPCHECKLISTMST "
                objCommand.CommandText = str
                _DynDtoMast.IncSlno = objCommand.ExecuteScalar

                str = " Insert Into IPCHECKLISTMST (CK_CODE, ICC_USCODE, ICD_ENTDATE, ICN_SLNO, IP_NO, PT_NO) "
                ' EntryDate is formatted with the invariant culture as dd/MM/yyyy and parsed back
                ' by to_date with the same mask. The time of day is therefore dropped, and the
                ' server's date settings do not change the result.
                str = str & " Values(?,?,to_date('" & _DynDtoMast.EntryDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                ' IncSlno is written into the SQL text, so only the four ? values are bound, in
                ' column order.
                str = str & _DynDtoMast.IncSlno & ",?,?) "
                objCommand.CommandText = str
                objCommand.Parameters.AddWithValue("CK_CODE", If(_DynDtoMast.FormCode, ""))
                objCommand.Parameters.AddWithValue("ICC_USCODE", If(_DynDtoMast.UserCode, ""))
                objCommand.Parameters.AddWithValue("IP_NO", If(_DynDtoMast.IpNo, ""))
                objCommand.Parameters.AddWithValue("PT_NO", If(_DynDtoMast.PatientNo, ""))
                objCommand.ExecuteNonQuery()
            End If

            ' Every detail row gets the same ICN_SLNO, written into the text from the master DTO.
            For Each _DynDtoDet As DynDto In _DynDtoMastDet

                str = " Insert Into IPCHECKLISTDET(CD_CODE,ICC_VALUE,ICN_SLNO,CKD_DESC,CKD_CONTROL_TYPE,CKD_VALUES,CKD_OTHER,CKD_OTHERCAPTION,CKD_OTHERVALUE) "
                str = str & "Values(?,?," & _DynDtoMast.IncSlno
                str = str & ",?,?,?,"
                str = str & "?,?,?)"
                objCommand.CommandText = str
                ' Clearing on each pass removes the master insert's parameters and the previous
                ' item's, leaving exactly the eight values for this row.
                objCommand.Parameters.Clear()
                objCommand.Parameters.AddWithValue("CD_CODE", If(_DynDtoDet.FormDetCode, ""))
                objCommand.Parameters.AddWithValue("ICC_VALUE", If(_DynDtoDet.IccValue, ""))
                objCommand.Parameters.AddWithValue("CKD_DESC", If(_DynDtoDet.FormDetDesc, ""))
                objCommand.Parameters.AddWithValue("CKD_CONTROL_TYPE", If(_DynDtoDet.FormControlType, ""))
                objCommand.Parameters.AddWithValue("CKD_VALUES", If(_DynDtoDet.FormDetValues, ""))
                objCommand.Parameters.AddWithValue("CKD_OTHER", If(_DynDtoDet.FormDetOther, ""))
                objCommand.Parameters.AddWithValue("CKD_OTHERCAPTION", If(_DynDtoDet.FormDetOtherCaption, ""))
                objCommand.Parameters.AddWithValue("CKD_OTHERVALUE", If(_DynDtoDet.FormDetOtherValues, ""))
                objCommand.ExecuteNonQuery()
            Next

            objTransaction.Commit()
            objConnection.Close()
            Return _DynDtoMast.IncSlno

        Catch Exp As Exception
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Save SaveDynamicForm.", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' OracleClient version of the entry save. When IncSlno is 0 it allocates a serial number and
    ''' inserts the master row, including the visit number. If any items were passed, it replaces
    ''' all detail rows of the entry by deleting them and inserting the list; an empty list leaves
    ''' existing rows as they are. After the commit it calls the ipchecklistmst_logUPD procedure
    ''' with the serial number, and it returns IncSlno.
    ''' </summary>
    Public Function SaveDynamicFormOra(ByRef _DynDtoMast As DynDto, ByRef _DynDtoMastDet As List(Of DynDto)) As Integer
        Dim appSett As New AppSettings
        Dim objOraConnection As New OracleClient.OracleConnection
        Dim objOraCommand As New OracleClient.OracleCommand
        Dim oDTAdapt As New OracleClient.OracleDataAdapter
        Dim objOraTransaction As OracleClient.OracleTransaction
        Dim objclassDbFunctions As New ClassDbFunctions
        Dim str As String = ""
        Dim oDT As New DataTable("dtFormDet")
        Try
            sClinicalUser = appSett.GetClinicalUser
            objOraConnection.ConnectionString = appSett.GetConnectionStringForFunc
            objOraConnection.Open()
            objOraCommand.Connection = objOraConnection
            objOraTransaction = objOraConnection.BeginTransaction()
            objOraCommand.Transaction = objOraTransaction

            If _DynDtoMast.IncSlno = 0 Then
                ' nvl around Max makes an empty table give 1 rather than null; a highest value of
                ' 41 gives 42.
                str = " Select nvl(Max(ICN_SLNO),0)+1 ICN_SLNO From IPCHECKLISTMST "
                objOraCommand.CommandText = str
                _DynDtoMast.IncSlno = objOraCommand.ExecuteScalar

                str = " Insert Into IPCHECKLISTMST (CK_CODE, ICC_USCODE, ICD_ENTDATE, ICN_SLNO, IP_NO, PT_NO,VSC_SLNO) "
                ' The master date keeps the time. HH:mm:ss with the invariant culture matches
                ' Oracle's hh24:mi:ss mask, so a 2:05:09 PM entry is sent as 14:05:09.
                str = str & " Values(:CK_CODE,:ICC_USCODE,to_date('" & _DynDtoMast.EntryDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                str = str & _DynDtoMast.IncSlno & ",:IP_NO,:PT_NO,:VSC_SLNO) "
                objOraCommand.CommandText = str
                objOraCommand.Parameters.AddWithValue("CK_CODE", If(_DynDtoMast.FormCode, ""))
                objOraCommand.Parameters.AddWithValue("ICC_USCODE", If(_DynDtoMast.UserCode, ""))
                objOraCommand.Parameters.AddWithValue("IP_NO", If(_DynDtoMast.IpNo, ""))
                objOraCommand.Parameters.AddWithValue("PT_NO", If(_DynDtoMast.PatientNo, ""))
                objOraCommand.Parameters.AddWithValue("VSC_SLNO", If(_DynDtoMast.VistSlno, ""))
                objOraCommand.ExecuteNonQuery()
                ' The delete that follows has no placeholders and runs with whatever parameters
                ' remain on the command, so the master's five are removed here.
                objOraCommand.Parameters.Clear()
            End If
            If _DynDtoMastDet.Count > 0 Then
                ' Delete-then-insert makes the passed list the complete set of detail rows for
                ' this serial number. The delete runs only when the list is non-empty.
                str = " Delete   from IPCHECKLISTDET A "
                str = str & "  where A.ICN_SLNO='" & _DynDtoMast.IncSlno & "' "
                objOraCommand.CommandText = str
                objOraCommand.ExecuteNonQuery()
                If _DynDtoMastDet.Count > 0 Then
                    str = "Select ICN_SLNO, CD_CODE, ICC_VALUE, CKD_DESC, CKD_CONTROL_TYPE, CKD_VALUES, CKD_OTHERCAPTION, CKD_OTHERVALUE, CKD_OTHER from IPCHECKLISTDET WHERE ICN_SLNO='" & _DynDtoMast.IncSlno & "' "
                    objOraCommand.CommandText = str
                    Using sdrreader As OracleClient.OracleDataReader = objOraCommand.ExecuteReader()
                        oDT.Load(sdrreader)
                    End Using
                End If
                ' The insert text is set once; only the parameter values change per item.
                str = " Insert Into IPCHECKLISTDET(CD_CODE,ICC_VALUE,ICN_SLNO,CKD_DESC,CKD_CONTROL_TYPE,CKD_VALUES,CKD_OTHER,CKD_OTHERCAPTION,CKD_OTHERVALUE) "
                str = str & " Values(:CD_CODE,:ICC_VALUE,:ICN_SLNO,:CKD_DESC,:CKD_CONTROL_TYPE,:CKD_VALUES,:CKD_OTHER,:CKD_OTHERCAPTION,:CKD_OTHERVALUE)"
                objOraCommand.CommandText = str
                For Each _DynDtoDet As DynDto In _DynDtoMastDet

                    objOraCommand.Parameters.Clear()
                    ' Each parameter is declared with an Oracle type and size that mirrors its
                    ' column (Char 4, VarChar 3000, Char 1, VarChar 50). ICC_VALUE is VarChar with
                    ' no size, so its length follows the value bound.
                    objOraCommand.Parameters.Add(New OracleClient.OracleParameter("CD_CODE", OracleClient.OracleType.Char, 4, "CD_CODE")).Value = _DynDtoDet.FormDetCode
                    Dim oParameter As New OracleClient.OracleParameter
                    With oParameter
                        .OracleType = OracleClient.OracleType.VarChar
                        .ParameterName = "ICC_VALUE"
                    End With
                    objOraCommand.Parameters.Add(oParameter).Value = _DynDtoDet.IccValue
                    ' ICN_SLNO is bound as a Number from the master DTO, so every detail row
                    ' points at the same entry.
                    objOraCommand.Parameters.Add(New OracleClient.OracleParameter("ICN_SLNO", OracleClient.OracleType.Number, 10, "ICN_SLNO")).Value = _DynDtoMast.IncSlno
                    objOraCommand.Parameters.Add(New OracleClient.OracleParameter("CKD_DESC", OracleClient.OracleType.VarChar, 3000, "CKD_DESC")).Value = _DynDtoDet.FormDetDesc
                    objOraCommand.Parameters.Add(New OracleClient.OracleParameter("CKD_CONTROL_TYPE", OracleClient.OracleType.Char, 1, "CKD_CONTROL_TYPE")).Value = _DynDtoDet.FormControlType
                    objOraCommand.Parameters.Add(New OracleClient.OracleParameter("CKD_VALUES", OracleClient.OracleType.VarChar, 3000, "CKD_VALUES")).Value = _DynDtoDet.FormDetValues
                    objOraCommand.Parameters.Add(New OracleClient.OracleParameter("CKD_OTHER", OracleClient.OracleType.Char, 1, "CKD_OTHER")).Value = _DynDtoDet.FormDetOther
                    objOraCommand.Parameters.Add(New OracleClient.OracleParameter("CKD_OTHERCAPTION", OracleClient.OracleType.VarChar, 50, "CKD_OTHERCAPTION")).Value = _DynDtoDet.FormDetOtherCaption
                    objOraCommand.Parameters.Add(New OracleClient.OracleParameter("CKD_OTHERVALUE", OracleClient.OracleType.VarChar, 50, "CKD_OTHERVALUE")).Value = _DynDtoDet.FormDetOtherValues
                    objOraCommand.ExecuteNonQuery()
                Next
            End If

            ' The commit comes before the procedure call, so the entry is already stored when the
            ' procedure runs. The call receives the serial number as a quoted literal, and the
            ' parameters are cleared so none are sent with it.
            objOraTransaction.Commit()
            str = " begin ipchecklistmst_logUPD('" & _DynDtoMast.IncSlno & "'); end; "
            objOraCommand.CommandText = str
            objOraCommand.Parameters.Clear()
            Dim rownum As Long = objOraCommand.ExecuteNonQuery()

            objOraConnection.Close()

            SaveDynamicFormOra = _DynDtoMast.IncSlno

        Catch Exp As Exception
            If objOraTransaction IsNot Nothing Then objOraTransaction.Rollback()
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Save SaveDynamicForm.", Exp)
        Finally
            objOraCommand.Dispose()
            objOraConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' OleDb variant of SaveDynamicFormOra that inserts detail rows through an OleDbDataAdapter
    ''' instead of a loop of commands. It also records VSC_SLNO on a new master, calls
    ''' ipchecklistmst_logUPD after the commit, and returns IncSlno.
    ''' </summary>
    Public Function SaveDynamicForm1OLD(ByRef _DynDtoMast As DynDto, ByRef _DynDtoMastDet As List(Of DynDto)) As Integer
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim objTransaction As Data.OleDb.OleDbTransaction
        Dim objclassDbFunctions As New ClassDbFunctions
        Dim str As String = ""
        Dim rownum As Long
        Dim oDTAdapt As New Data.OleDb.OleDbDataAdapter
        Dim oDT As New DataTable("dtFormDet")


        Try
            sClinicalUser = appSett.GetClinicalUser

            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            objTransaction = objConnection.BeginTransaction()
            objCommand.Transaction = objTransaction

            If _DynDtoMast.IncSlno = 0 Then
                str = " Select nvl(Max(ICN_SLNO),0)+1 ICN_SLNO From IPCHECKLISTMST "
                objCommand.CommandText = str
                _DynDtoMast.IncSlno = objCommand.ExecuteScalar

                str = " Insert Into IPCHECKLISTMST (CK_CODE, ICC_USCODE, ICD_ENTDATE, ICN_SLNO, IP_NO, PT_NO,VSC_SLNO) "
                str = str & " Values(?,?,to_date('" & _DynDtoMast.EntryDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                str = str & _DynDtoMast.IncSlno & ",?,?,?) "
                objCommand.CommandText = str
                objCommand.Parameters.AddWithValue("CK_CODE", If(_DynDtoMast.FormCode, ""))
                objCommand.Parameters.AddWithValue("ICC_USCODE", If(_DynDtoMast.UserCode, ""))
                objCommand.Parameters.AddWithValue("IP_NO", If(_DynDtoMast.IpNo, ""))
                objCommand.Parameters.AddWithValue("PT_NO", If(_DynDtoMast.PatientNo, ""))
                objCommand.Parameters.AddWithValue("VSC_SLNO", If(_DynDtoMast.VistSlno, ""))
                objCommand.ExecuteNonQuery()
                objCommand.Parameters.Clear()
            End If
            If _DynDtoMastDet.Count > 0 Then
                str = " Delete   from IPCHECKLISTDET A "
                str = str & "  where A.ICN_SLNO='" & _DynDtoMast.IncSlno & "' "
                objCommand.CommandText = str
                objCommand.ExecuteNonQuery()
                If _DynDtoMastDet.Count > 0 Then
                    ' Reading from the just-emptied rows returns nothing but gives oDT the
                    ' IPCHECKLISTDET columns, so NewRow below has every column the insert maps.
                    str = "Select * from IPCHECKLISTDET WHERE ICN_SLNO='" & _DynDtoMast.IncSlno & "' "
                    objCommand.CommandText = str
                    Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                        oDT.Load(sdrreader)
                    End Using
                End If
                str = " Insert Into IPCHECKLISTDET(CD_CODE,ICC_VALUE,ICN_SLNO,CKD_DESC,CKD_CONTROL_TYPE,CKD_VALUES,CKD_OTHER,CKD_OTHERCAPTION,CKD_OTHERVALUE) "
                str = str & " Values(?,?,?,?,?,?,?,?,?)"
                objCommand.CommandText = str

                ' The last argument of each parameter is its source column, so the adapter copies
                ' that column of each row into the parameter. The order of the Add calls must
                ' match the ? order in the insert.
                objCommand.Parameters.Add(New OleDbParameter("CD_CODE", OleDbType.Char, 4, "CD_CODE"))
                objCommand.Parameters.Add(New OleDbParameter("ICC_VALUE", OleDbType.LongVarChar, Integer.MaxValue, "ICC_VALUE"))
                objCommand.Parameters.Add(New OleDbParameter("ICN_SLNO", OleDbType.Numeric, 10, "ICN_SLNO"))
                objCommand.Parameters.Add(New OleDbParameter("CKD_DESC", OleDbType.VarChar, 3000, "CKD_DESC"))
                objCommand.Parameters.Add(New OleDbParameter("CKD_CONTROL_TYPE", OleDbType.Char, 1, "CKD_CONTROL_TYPE"))
                objCommand.Parameters.Add(New OleDbParameter("CKD_VALUES", OleDbType.VarChar, 3000, "CKD_VALUES"))
                objCommand.Parameters.Add(New OleDbParameter("CKD_OTHER", OleDbType.Char, 1, "CKD_OTHER"))
                objCommand.Parameters.Add(New OleDbParameter("CKD_OTHERCAPTION", OleDbType.VarChar, 50, "CKD_OTHERCAPTION"))
                objCommand.Parameters.Add(New OleDbParameter("CKD_OTHERVALUE", OleDbType.VarChar, 50, "CKD_OTHERVALUE"))
                oDTAdapt.InsertCommand = objCommand

                For Each _DynDtoDet As DynDto In _DynDtoMastDet
                    Dim oRow As DataRow
                    oRow = oDT.NewRow
                    With oRow
                        .Item("CD_CODE") = _DynDtoDet.FormDetCode
                        ' Control type "K" keeps the value but blanks CKD_VALUES; every other type
                        ' keeps both.
                        Select Case _DynDtoDet.FormControlType
                            Case "K"
                                .Item("ICC_VALUE") = _DynDtoDet.IccValue
                                .Item("CKD_VALUES") = ""
                            Case Else
                                .Item("ICC_VALUE") = _DynDtoDet.IccValue
                                .Item("CKD_VALUES") = _DynDtoDet.FormDetValues
                        End Select
                        .Item("ICN_SLNO") = _DynDtoMast.IncSlno
                        .Item("CKD_DESC") = _DynDtoDet.FormDetDesc
                        .Item("CKD_CONTROL_TYPE") = _DynDtoDet.FormControlType
                        .Item("CKD_OTHER") = _DynDtoDet.FormDetOther
                        .Item("CKD_OTHERCAPTION") = _DynDtoDet.FormDetOtherCaption
                        .Item("CKD_OTHERVALUE") = _DynDtoDet.FormDetOtherValues
                    End With
                    oDT.Rows.Add(oRow)
                Next
            End If
            ' Update runs InsertCommand once for each row in Added state. With an empty list oDT
            ' has no rows, so nothing is written and the unset InsertCommand is never needed.
            oDTAdapt.Update(oDT)

            objTransaction.Commit()
            ' The procedure runs after the commit, with the serial number inlined as a quoted
            ' literal.
            str = " begin ipchecklistmst_logUPD('" & _DynDtoMast.IncSlno & "'); end; "
            objCommand.CommandText = str
            rownum = objCommand.ExecuteNonQuery()

            objConnection.Close()

            SaveDynamicForm1OLD = _DynDtoMast.IncSlno

        Catch Exp As Exception
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Save SaveDynamicForm.", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Main OleDb entry save with an audit log, all in one transaction. It creates the master when
    ''' IncSlno is 0, appends a master log row, replaces the entry's detail rows with the list,
    ''' appends a log copy of each detail, and may update the visit status. sskey records in both
    ''' logs whether this save created the entry ('N') or edited it ('E'). A primary-key clash on
    ''' the master retries the whole save with a fresh serial number.
    ''' </summary>
    Public Function SaveDynamicForm1(ByRef _DynDtoMast As DynDto, ByRef _DynDtoMastDet As List(Of DynDto)) As Integer
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        ' A second command on the same connection and transaction gives the log adapter its own
        ' text and parameters, while objCommand serves the detail adapter.
        Dim objLogCommand As New Data.OleDb.OleDbCommand
        Dim objTransaction As Data.OleDb.OleDbTransaction
        Dim objclassDbFunctions As New ClassDbFunctions
        Dim str As String = ""
        Dim oDTAdapt As New Data.OleDb.OleDbDataAdapter
        Dim oDT As New DataTable("dtFormDet")
        Dim oDTLogAdapt As New Data.OleDb.OleDbDataAdapter
        Dim oDTLog As New DataTable("dtFormDetLog")
        ' Starts as 'E' and becomes 'N' only when this call inserts the master row.
        Dim sskey As String = "E"

        Try
            sClinicalUser = appSett.GetClinicalUser

            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            objLogCommand.Connection = objConnection
            objTransaction = objConnection.BeginTransaction()
            objCommand.Transaction = objTransaction
            objLogCommand.Transaction = objTransaction

            If _DynDtoMast.IncSlno = 0 Then
                str = " Select nvl(Max(ICN_SLNO),0)+1 ICN_SLNO From IPCHECKLISTMST "
                objCommand.CommandText = str
                _DynDtoMast.IncSlno = objCommand.ExecuteScalar

                ' The master row here also carries VSC_SLNO and TB_SLNO, so LoadForm can later
                ' filter on TB_SLNO.
                str = " Insert Into IPCHECKLISTMST (CK_CODE, ICC_USCODE, ICD_ENTDATE, ICN_SLNO, IP_NO, PT_NO,VSC_SLNO,TB_SLNO) "
                str = str & " Values(?,?,to_date('" & _DynDtoMast.EntryDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                str = str & _DynDtoMast.IncSlno & ",?,?,?,?) "
                objCommand.CommandText = str
                objCommand.Parameters.AddWithValue("CK_CODE", If(_DynDtoMast.FormCode, ""))
                objCommand.Parameters.AddWithValue("ICC_USCODE", If(_DynDtoMast.UserCode, ""))
                objCommand.Parameters.AddWithValue("IP_NO", If(_DynDtoMast.IpNo, ""))
                objCommand.Parameters.AddWithValue("PT_NO", If(_DynDtoMast.PatientNo, ""))
                objCommand.Parameters.AddWithValue("VSC_SLNO", If(_DynDtoMast.VistSlno, ""))
                objCommand.Parameters.AddWithValue("TB_SLNO", If(_DynDtoMast.TbSlno, ""))
                objCommand.ExecuteNonQuery()
                objCommand.Parameters.Clear()
                sskey = "N"
            End If


            ' Log numbers are counted per entry: the first save of serial 42 gets LOG_SLNO 1 and
            ' the next save of 42 gets 2. The master log row and every detail log row of this save
            ' share the number.
            str = " select nvl(max(log_slno),0)+1 as logslno from ipchecklistmst_LOG where  ICN_SLNO=" & _DynDtoMast.IncSlno
            objCommand.CommandText = str
            Dim lgSlno As Long = objCommand.ExecuteScalar

            ' ICD_LOGDATE takes the database sysdate and LOG_STATUS takes sskey. TB_SLNO is not
            ' copied into the log.
            str = " Insert Into IPCHECKLISTMST_LOG (LOG_SLNO,CK_CODE, ICC_USCODE, ICD_ENTDATE, ICN_SLNO, IP_NO, PT_NO,VSC_SLNO,ICD_LOGDATE,LOG_STATUS) "
            str = str & " Values(" & lgSlno & ",?,?,to_date('" & _DynDtoMast.EntryDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
            str = str & _DynDtoMast.IncSlno & ",?,?,?,sysdate,'" & sskey & "') "
            objCommand.CommandText = str
            objCommand.Parameters.AddWithValue("CK_CODE", If(_DynDtoMast.FormCode, ""))
            objCommand.Parameters.AddWithValue("ICC_USCODE", If(_DynDtoMast.UserCode, ""))
            objCommand.Parameters.AddWithValue("IP_NO", If(_DynDtoMast.IpNo, ""))
            objCommand.Parameters.AddWithValue("PT_NO", If(_DynDtoMast.PatientNo, ""))
            objCommand.Parameters.AddWithValue("VSC_SLNO", If(_DynDtoMast.VistSlno, ""))
            objCommand.ExecuteNonQuery()
            ' Cleared because the detail statements below bind their own parameters by position.
            objCommand.Parameters.Clear()
            ' With an empty item list, the block below is skipped and existing detail rows remain,
            ' but the master log row above has already been written.
            If _DynDtoMastDet.Count > 0 Then
                str = " Delete   from IPCHECKLISTDET A "
                str = str & "  where A.ICN_SLNO='" & _DynDtoMast.IncSlno & "' "
                objCommand.CommandText = str
                objCommand.ExecuteNonQuery()
                If _DynDtoMastDet.Count > 0 Then
                    ' Reading the just-emptied rows gives oDT the IPCHECKLISTDET columns without
                    ' data, so NewRow below has the right schema.
                    str = "Select * from IPCHECKLISTDET WHERE ICN_SLNO='" & _DynDtoMast.IncSlno & "' "
                    objCommand.CommandText = str
                    Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                        oDT.Load(sdrreader)
                    End Using
                End If
                str = " Insert Into IPCHECKLISTDET(CD_CODE,ICC_VALUE,ICN_SLNO,CKD_DESC,CKD_CONTROL_TYPE,CKD_VALUES,CKD_OTHER,CKD_OTHERCAPTION,CKD_OTHERVALUE) "
                str = str & " Values(?,?,?,?,?,?,?,?,?)"
                objCommand.CommandText = str
                objCommand.Parameters.Clear()
                ' Source-column mappings let oDTAdapt copy each row's columns into the ?
                ' placeholders in this Add order.
                objCommand.Parameters.Add(New OleDbParameter("CD_CODE", OleDbType.Char, 4, "CD_CODE"))
                objCommand.Parameters.Add(New OleDbParameter("ICC_VALUE", OleDbType.LongVarChar, Integer.MaxValue, "ICC_VALUE"))
                objCommand.Parameters.Add(New OleDbParameter("ICN_SLNO", OleDbType.Numeric, 10, "ICN_SLNO"))
                objCommand.Parameters.Add(New OleDbParameter("CKD_DESC", OleDbType.VarChar, 3000, "CKD_DESC"))
                objCommand.Parameters.Add(New OleDbParameter("CKD_CONTROL_TYPE", OleDbType.Char, 1, "CKD_CONTROL_TYPE"))
                objCommand.Parameters.Add(New OleDbParameter("CKD_VALUES", OleDbType.VarChar, 3000, "CKD_VALUES"))
                objCommand.Parameters.Add(New OleDbParameter("CKD_OTHER", OleDbType.Char, 1, "CKD_OTHER"))
                objCommand.Parameters.Add(New OleDbParameter("CKD_OTHERCAPTION", OleDbType.VarChar, 50, "CKD_OTHERCAPTION"))
                objCommand.Parameters.Add(New OleDbParameter("CKD_OTHERVALUE", OleDbType.VarChar, 50, "CKD_OTHERVALUE"))
                oDTAdapt.InsertCommand = objCommand

                For Each _DynDtoDet As DynDto In _DynDtoMastDet
                    Dim oRow As DataRow
                    oRow = oDT.NewRow
                    With oRow
                        .Item("CD_CODE") = _DynDtoDet.FormDetCode
                        Select Case _DynDtoDet.FormControlType
                            Case "K"
                                .Item("ICC_VALUE") = _DynDtoDet.IccValue
                                .Item("CKD_VALUES") = ""
                            Case Else
                                .Item("ICC_VALUE") = _DynDtoDet.IccValue
                                .Item("CKD_VALUES") = _DynDtoDet.FormDetValues
                        End Select
                        .Item("ICN_SLNO") = _DynDtoMast.IncSlno
                        .Item("CKD_DESC") = _DynDtoDet.FormDetDesc
                        .Item("CKD_CONTROL_TYPE") = _DynDtoDet.FormControlType
                        .Item("CKD_OTHER") = _DynDtoDet.FormDetOther
                        .Item("CKD_OTHERCAPTION") = _DynDtoDet.FormDetOtherCaption
                        .Item("CKD_OTHERVALUE") = _DynDtoDet.FormDetOtherValues
                    End With
                    oDT.Rows.Add(oRow)
                Next
                If _DynDtoMastDet.Count > 0 Then
                    ' This read gives oDTLog the log table's columns. Any earlier log rows it
                    ' loads stay Unchanged and are not sent again by Update.
                    str = "Select * from IPCHECKLISTDET_LOG WHERE ICN_SLNO='" & _DynDtoMast.IncSlno & "' "
                    objLogCommand.CommandText = str
                    Using sdrreader As OleDbDataReader = objLogCommand.ExecuteReader()
                        oDTLog.Load(sdrreader)
                    End Using
                End If

                str = " Insert Into IPCHECKLISTDET_LOG(LOG_SLNO,CD_CODE,ICC_VALUE,ICN_SLNO,CKD_DESC,CKD_CONTROL_TYPE,CKD_VALUES,CKD_OTHER,CKD_OTHERCAPTION,CKD_OTHERVALUE,CKD_LOGDATE,CKD_LOGSTATUS) "
                str = str & " Values(?,?,?,?,?,?,?,?,?,?,?,?)"
                objLogCommand.CommandText = str
                objLogCommand.Parameters.Clear()
                objLogCommand.Parameters.Add(New OleDbParameter("LOG_SLNO", OleDbType.Numeric, 10, "LOG_SLNO"))
                objLogCommand.Parameters.Add(New OleDbParameter("CD_CODE", OleDbType.Char, 4, "CD_CODE"))
                objLogCommand.Parameters.Add(New OleDbParameter("ICC_VALUE", OleDbType.LongVarChar, Integer.MaxValue, "ICC_VALUE"))
                objLogCommand.Parameters.Add(New OleDbParameter("ICN_SLNO", OleDbType.Numeric, 10, "ICN_SLNO"))
                objLogCommand.Parameters.Add(New OleDbParameter("CKD_DESC", OleDbType.VarChar, 3000, "CKD_DESC"))
                objLogCommand.Parameters.Add(New OleDbParameter("CKD_CONTROL_TYPE", OleDbType.Char, 1, "CKD_CONTROL_TYPE"))
                objLogCommand.Parameters.Add(New OleDbParameter("CKD_VALUES", OleDbType.VarChar, 3000, "CKD_VALUES"))
                objLogCommand.Parameters.Add(New OleDbParameter("CKD_OTHER", OleDbType.Char, 1, "CKD_OTHER"))
                objLogCommand.Parameters.Add(New OleDbParameter("CKD_OTHERCAPTION", OleDbType.VarChar, 50, "CKD_OTHERCAPTION"))
                objLogCommand.Parameters.Add(New OleDbParameter("CKD_OTHERVALUE", OleDbType.VarChar, 50, "CKD_OTHERVALUE"))
                ' CKD_LOGDATE is bound as OleDbType.Date from DateTime.Now set on each row.
                ' GetIpCheckListLogSavePoints lists save points by this value, and
                ' LoadFormFromIpCheckListLog finds a save again by it.
                objLogCommand.Parameters.Add(New OleDbParameter("CKD_LOGDATE", OleDbType.Date, 30, "CKD_LOGDATE"))
                objLogCommand.Parameters.Add(New OleDbParameter("CKD_LOGSTATUS", OleDbType.Char, 1, "CKD_LOGSTATUS"))
                oDTLogAdapt.InsertCommand = objLogCommand

                For Each _DynDtoDet As DynDto In _DynDtoMastDet
                    Dim oRow As DataRow
                    oRow = oDTLog.NewRow
                    With oRow
                        .Item("LOG_SLNO") = lgSlno
                        .Item("CD_CODE") = _DynDtoDet.FormDetCode
                        Select Case _DynDtoDet.FormControlType
                            Case "K"
                                .Item("ICC_VALUE") = _DynDtoDet.IccValue
                                .Item("CKD_VALUES") = ""
                            Case Else
                                .Item("ICC_VALUE") = _DynDtoDet.IccValue
                                .Item("CKD_VALUES") = _DynDtoDet.FormDetValues
                        End Select
                        .Item("ICN_SLNO") = _DynDtoMast.IncSlno
                        .Item("CKD_DESC") = _DynDtoDet.FormDetDesc
                        .Item("CKD_CONTROL_TYPE") = _DynDtoDet.FormControlType
                        .Item("CKD_OTHER") = _DynDtoDet.FormDetOther
                        .Item("CKD_OTHERCAPTION") = _DynDtoDet.FormDetOtherCaption
                        .Item("CKD_OTHERVALUE") = _DynDtoDet.FormDetOtherValues
                        .Item("CKD_LOGDATE") = DateTime.Now
                        .Item("CKD_LOGSTATUS") = sskey
                    End With
                    oDTLog.Rows.Add(oRow)
                Next
            End If
            ' Details are written before their log copies. Each adapter sends only the rows added
            ' in its loop, so with an empty list neither writes anything.
            oDTAdapt.Update(oDT)
            oDTLogAdapt.Update(oDTLog)

            ' Reads EntryFrom, VisitStatus and DoCode from the current request. Only when
            ' EntryFrom is "CD" and VisitStatus is "P" is the visit for this doctor moved to 'B'.
            ' A status of 'O' is left alone, and a null status counts as 'P'.
            If HttpContext.Current.Request("EntryFrom") = "CD" AndAlso HttpContext.Current.Request("VisitStatus") = "P" Then
                Dim sqls As String = "update visitdetl set vsc_status='B' where vsc_slno=? and Do_Code=? and nvl(vsc_status,'P')<>'O' "
                objCommand.CommandText = sqls
                objCommand.Parameters.Clear()
                objCommand.Parameters.AddWithValue("VSC_SLNO", If(_DynDtoMast.VistSlno, ""))
                objCommand.Parameters.AddWithValue("DO_CODE", If(HttpContext.Current.Request("DoCode"), ""))
                Dim resultRow As Integer = objCommand.ExecuteNonQuery()
            End If

            ' Everything above, including the visit update, commits or rolls back together.
            objTransaction.Commit()
            objConnection.Close()

            SaveDynamicForm1 = _DynDtoMast.IncSlno

        Catch Exp As Exception
            ' IndexOf > 0 requires the constraint name to appear after the first character of the
            ' message. The retry rolls back, sets IncSlno to 0 and calls this method again, which
            ' allocates a new serial number and inserts the master anew. Because the DTOs are
            ' ByRef, the caller receives the serial number the retry used. Other errors are logged
            ' and rethrown.
            If Exp.Message.IndexOf("PK_IPCHECKLISTMST") > 0 Then
                If objTransaction IsNot Nothing Then objTransaction.Rollback()
                _DynDtoMast.IncSlno = 0
                SaveDynamicForm1 = SaveDynamicForm1(_DynDtoMast, _DynDtoMastDet)
            Else
                If objTransaction IsNot Nothing Then objTransaction.Rollback()
                appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
                Throw New Exception("Failed to Save SaveDynamicForm.", Exp)
            End If

        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves one item definition through an OleDbDataAdapter. With a FormDetCode it loads that item
    ''' and updates its fields; otherwise it creates a new code and inserts the item under
    ''' FormGroupCode. It returns True, and a failure rolls back and rethrows.
    ''' </summary>
    Public Function AddItem(ByVal _dynDto As DynDto) As Boolean
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim objTransaction As Data.OleDb.OleDbTransaction
        Dim objclassDbFunctions As New ClassDbFunctions
        Dim str As String = ""
        Dim dt As New DataTable
        Dim oDTAdapt As New Data.OleDb.OleDbDataAdapter
        Dim oRow As DataRow
        Dim sResult As Boolean = False

        Try
            sClinicalUser = appSett.GetClinicalUser

            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            objTransaction = objConnection.BeginTransaction()
            objCommand.Transaction = objTransaction

            If _dynDto.FormDetCode <> "" Then
                sResult = True
                ' The row is loaded first so the adapter has a DataRow whose edits mark it
                ' Modified; Update then sends that row through UpdateCommand.
                str = "Select * from Checklistdetl  Where CD_CODE=? And CK_CODE=? "
                objCommand.CommandText = str
                objCommand.Parameters.AddWithValue("CD_CODE", _dynDto.FormDetCode)
                objCommand.Parameters.AddWithValue("CK_CODE", If(_dynDto.FormCode, ""))

                Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                    dt.Load(sdrreader)
                End Using

                str = " Update Checklistdetl Set CKD_DESC=?,CKD_ORDER=?,"
                str = str & " CKD_STATUS=?,CKD_CONTROL_TYPE=?,CKD_COMBO_ENTRY=?,CKD_OTHER=?,CKD_OTHERCAPTION=? "
                str = str & "  Where CD_CODE=? And CK_CODE=? "
                objCommand.CommandText = str
                ' Clearing drops the two lookup parameters, so only the nine update parameters
                ' remain, in the ? order of the statement.
                objCommand.Parameters.Clear()
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CKD_DESC", Data.OleDb.OleDbType.LongVarChar, Integer.MaxValue, "CKD_DESC"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CKD_ORDER", Data.OleDb.OleDbType.Numeric, 2, "CKD_ORDER"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CKD_STATUS", Data.OleDb.OleDbType.Char, 1, "CKD_STATUS"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CKD_CONTROL_TYPE", Data.OleDb.OleDbType.Char, 1, "CKD_CONTROL_TYPE"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CKD_COMBO_ENTRY", Data.OleDb.OleDbType.LongVarChar, Integer.MaxValue, "CKD_COMBO_ENTRY"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CKD_OTHER", Data.OleDb.OleDbType.Char, 1, "CKD_OTHER"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CKD_OTHERCAPTION", Data.OleDb.OleDbType.VarChar, 100, "CKD_OTHERCAPTION"))
                ' The WHERE parameters map to CD_CODE and CK_CODE. Neither key is edited below, so
                ' they carry the keys of the loaded row.
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("W_CD_CODE", Data.OleDb.OleDbType.Char, 4, "CD_CODE"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("W_CK_CODE", Data.OleDb.OleDbType.Char, 4, "CK_CODE"))
                oDTAdapt.UpdateCommand = objCommand
                ' Takes the first loaded row. An item code that matches nothing leaves dt empty,
                ' so this indexing throws and the transaction rolls back.
                oRow = dt.Select()(0)
                With oRow
                    ' FormDetDesc and FormDetMultipleData are trimmed without a Nothing guard; a
                    ' Nothing there throws and nothing is written.
                    .Item("CKD_DESC") = _dynDto.FormDetDesc.Trim()
                    .Item("CKD_ORDER") = _dynDto.FormDetOrder
                    .Item("CKD_STATUS") = _dynDto.FormDetStatus
                    .Item("CKD_CONTROL_TYPE") = _dynDto.FormControlType
                    .Item("CKD_COMBO_ENTRY") = _dynDto.FormDetMultipleData.Trim()
                    .Item("CKD_OTHER") = _dynDto.FormDetOther
                    .Item("CKD_OTHERCAPTION") = _dynDto.FormDetOtherCaption
                End With
                oDTAdapt.Update(dt)
            Else
                ' 1=2 returns no rows, only the Checklistdetl columns, so NewRow below has the
                ' right schema.
                str = "Select * from Checklistdetl  Where 1=2"
                objCommand.CommandText = str

                Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                    dt.Load(sdrreader)
                End Using

                ' The new item code comes from GetMasterMaxNo, called with the upper-cased
                ' description, and is stored back into the DTO before the row is built.
                _dynDto.FormDetCode = objclassDbFunctions.GetMasterMaxNo(_dynDto.FormDetDesc.Trim.ToUpper, "CHECKLISTDETL", "CD_CODE", 4, "")
                str = "Insert Into CHECKLISTDETL (CD_CODE,CK_CODE,CKG_CODE,CKD_DESC,CKD_ORDER,"
                str = str & "CKD_CONTROL_TYPE,CKD_COMBO_ENTRY,CKD_STATUS,US_CODE,"
                str = str & "CKD_OTHER,CKD_OTHERCAPTION) Values "
                str = str & "(?,?,?,?,?,"
                str = str & "?,?,?,?,"
                str = str & "?,?)"
                objCommand.CommandText = str
                ' No parameters were added on this path before, so the list holds just these
                ' eleven, in the order of the ? marks. Sizes follow the column types, e.g. Numeric
                ' 2 for CKD_ORDER.
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CD_CODE", Data.OleDb.OleDbType.Char, 4, "CD_CODE"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CK_CODE", Data.OleDb.OleDbType.Char, 4, "CK_CODE"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CKG_CODE", Data.OleDb.OleDbType.Char, 4, "CKG_CODE"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CKD_DESC", Data.OleDb.OleDbType.LongVarChar, Integer.MaxValue, "CKD_DESC"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CKD_ORDER", Data.OleDb.OleDbType.Numeric, 2, "CKD_ORDER"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CKD_CONTROL_TYPE", Data.OleDb.OleDbType.Char, 1, "CKD_CONTROL_TYPE"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CKD_COMBO_ENTRY", Data.OleDb.OleDbType.LongVarChar, Integer.MaxValue, "CKD_COMBO_ENTRY"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CKD_STATUS", Data.OleDb.OleDbType.Char, 1, "CKD_STATUS"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("US_CODE", Data.OleDb.OleDbType.Char, 4, "US_CODE"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CKD_OTHER", Data.OleDb.OleDbType.Char, 1, "CKD_OTHER"))
                objCommand.Parameters.Add(New Data.OleDb.OleDbParameter("CKD_OTHERCAPTION", Data.OleDb.OleDbType.VarChar, 100, "CKD_OTHERCAPTION"))
                oDTAdapt.InsertCommand = objCommand
                oRow = dt.NewRow
                With oRow
                    .Item("CD_CODE") = _dynDto.FormDetCode
                    .Item("CK_CODE") = _dynDto.FormCode
                    .Item("CKG_CODE") = _dynDto.FormGroupCode
                    .Item("CKD_ORDER") = _dynDto.FormDetOrder
                    .Item("CKD_DESC") = _dynDto.FormDetDesc.Trim()
                    .Item("CKD_CONTROL_TYPE") = _dynDto.FormControlType
                    .Item("CKD_COMBO_ENTRY") = _dynDto.FormDetMultipleData.Trim
                    .Item("CKD_STATUS") = _dynDto.FormDetStatus
                    .Item("US_CODE") = _dynDto.UserCode
                    .Item("CKD_OTHER") = _dynDto.FormDetOther
                    .Item("CKD_OTHERCAPTION") = _dynDto.FormDetOtherCaption
                End With
                dt.Rows.Add(oRow)
                ' The new row is in Added state, so Update sends it through InsertCommand once.
                oDTAdapt.Update(dt)
            End If
            objTransaction.Commit()
            objConnection.Close()
            AddItem = True

        Catch Exp As Exception
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Save AddItem.", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one group row of a form in its own transaction and returns True. Item rows and child
    ''' groups that name it as parent are not touched. Those children are no longer reached from a
    ''' root by the CONNECT BY readers, and the group's items no longer appear under any group.
    ''' </summary>
    Public Function DeleteGroup(ByVal _dynDto As DynDto) As Boolean
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim objOleDBTransaction As Data.OleDb.OleDbTransaction
        Dim str As String = ""

        Try
            sClinicalUser = appSett.GetClinicalUser

            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            objOleDBTransaction = objConnection.BeginTransaction()
            objCommand.Transaction = objOleDBTransaction

            str = " Delete From CHECKLISTGROUP Where CKG_CODE="
            str = str & "? And CK_CODE=?"
            objCommand.CommandText = str
            objCommand.Parameters.AddWithValue("CKG_CODE", If(_dynDto.FormGroupCode, ""))
            objCommand.Parameters.AddWithValue("CK_CODE", If(_dynDto.FormCode, ""))
            objCommand.ExecuteNonQuery()

            objOleDBTransaction.Commit()
            objConnection.Close()
            DeleteGroup = True

        Catch Exp As Exception
            If objOleDBTransaction IsNot Nothing Then objOleDBTransaction.Rollback()
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Delete DeleteGroup.", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one item definition by item and form code and returns True. Saved entry rows that
    ''' refer to the code remain, but LoadForm and the log reader start from the definitions, so
    ''' they no longer show those values.
    ''' </summary>
    Public Function DeleteItem(ByVal _dynDto As DynDto) As Boolean
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim objOleDBTransaction As Data.OleDb.OleDbTransaction
        Dim str As String = ""

        Try
            sClinicalUser = appSett.GetClinicalUser

            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            objOleDBTransaction = objConnection.BeginTransaction()
            objCommand.Transaction = objOleDBTransaction

            str = " Delete From Checklistdetl Where CD_CODE="
            str = str & "? And CK_CODE=?"
            objCommand.CommandText = str
            objCommand.Parameters.AddWithValue("CD_CODE", If(_dynDto.FormDetCode, ""))
            objCommand.Parameters.AddWithValue("CK_CODE", If(_dynDto.FormCode, ""))
            objCommand.ExecuteNonQuery()

            objOleDBTransaction.Commit()
            objConnection.Close()
            DeleteItem = True

        Catch Exp As Exception
            If objOleDBTransaction IsNot Nothing Then objOleDBTransaction.Rollback()
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Delete DeleteItem.", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the save points of one entry: one row per distinct detail log time, with the name of
    ''' the user on the matching master log row, newest first. Log rows marked 'D' by
    ''' DeleteDynamicFormListEntry are excluded, and a null status counts as kept.
    ''' </summary>
    Public Function GetIpCheckListLogSavePoints(ByVal DynDto As DynDto) As DataTable
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim str As String = ""

        Try
            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            sClinicalUser = appSett.GetClinicalUser

            objCommand.Connection = objConnection
            ' LogDateTime is the 12-hour text of CKD_LOGDATE, so 14:05:09 becomes '02:05:09 PM'
            ' after the date; LoadFormFromIpCheckListLog parses that shape back. The raw
            ' CKD_LOGDATE is also selected so the DISTINCT query can ORDER BY it.
            str = " SELECT DISTINCT TO_CHAR (IPCHECKLISTDET_LOG.CKD_LOGDATE, 'dd/MM/yyyy hh:mi:ss AM') AS LogDateTime,Users.usc_name as UserName,IPCHECKLISTDET_LOG.CKD_LOGDATE"
            str = str & "  FROM IPCHECKLISTDET_LOG,IPCHECKLISTMST_LOG,Users "
            str = str & " WHERE IPCHECKLISTDET_LOG.ICN_SLNO = '" & DynDto.IncSlno & "' "
            str = str & " AND IPCHECKLISTMST_LOG.ICC_USCODE = Users.US_CODE"
            str = str & " AND IPCHECKLISTMST_LOG.ICN_SLNO = IPCHECKLISTDET_LOG.ICN_SLNO"
            str = str & " AND nvl(IPCHECKLISTDET_LOG.CKD_LOGSTATUS,'E') !='D'"
            ' Joining on LOG_SLNO as well as ICN_SLNO pairs each detail log row with the master
            ' log row of the same save, so UserName is that save's ICC_USCODE.
            str = str & " AND IPCHECKLISTMST_LOG.LOG_SLNO = IPCHECKLISTDET_LOG.LOG_SLNO"
            str = str & " ORDER BY CKD_LOGDATE Desc"
            objCommand.CommandText = str

            Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(sdrreader)
            End Using

            objConnection.Close()
            GetIpCheckListLogSavePoints = dt

        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Load GetIpCheckListLogSavePoints()", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a form page as it stood at one save point. It uses the same tree and DECODE
    ''' fallbacks as LoadForm, but the values come from the log tables, for the entry whose detail
    ''' log time equals EntryDate to the second. That time match excludes the other saves of the
    ''' same entry, and LOG_SLNO pairs the master and detail log rows of one save.
    ''' </summary>
    Public Function LoadFormFromIpCheckListLog(ByVal DynDto As DynDto, Optional ByVal Oraconn As String = "") As DataTable
        Dim appSett As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim objOraConnection As New OracleClient.OracleConnection
        Dim objOraCommand As New OracleClient.OracleCommand
        Dim dt As New DataTable
        Dim str As String = ""
        Try
            If Oraconn = "ORA" Then
                objOraConnection.ConnectionString = appSett.GetConnectionStringForFunc
                objOraConnection.Open()
                objOraCommand.Connection = objOraConnection
            Else
                objConnection.ConnectionString = appSett.GetConnectionString
                objConnection.Open()
                objCommand.Connection = objConnection
            End If
            sClinicalUser = appSett.GetClinicalUser


            ' EntryDate is formatted as dd/MM/yyyy hh:mm:ss tt with the invariant culture and read
            ' with Oracle's dd/MM/yyyy hh:mi:ss am mask, where the am element also accepts PM;
            ' 14:05:09 is sent as '02:05:09 PM'. Fractions of a second are not sent, so the
            ' comparison works on whole seconds.
            str = "  SELECT B.CK_CODE,  " _
                & "                  B.CKG_CODE, B.CKG_NAME,A.CKD_DESC, A.CD_CODE, A.CKD_CONTROL_TYPE,  " _
                & "                  A.CKD_COMBO_ENTRY, A.CKD_ORDER, '' shtml,  " _
                & "                  'False' sVisible,    '' VALUE,  " _
                & "                  B.CPARENT_GROUP,   LEVEL,initcap(E.CKL_NAME) CKL_NAME,  " _
                & "                  DECODE (data.CKD_OTHER, '', A.CKD_OTHER, data.CKD_OTHER) CKD_OTHER," _
                & "                  DECODE (data.CKD_OTHERCAPTION, '', A.CKD_OTHERCAPTION, data.CKD_OTHERCAPTION) CKD_OTHERCAPTION," _
                & "                  decode(data.CKD_DESC,'',A.CKD_DESC,data.CKD_DESC) item,  " _
                & "                  decode(data.CKD_CONTROL_TYPE,'',A.CKD_CONTROL_TYPE,data.CKD_CONTROL_TYPE) CONTROLTYPE,  " _
                & "                data.CKD_VALUES CKD_VALUES,A.CKD_COMBO_ENTRY Answers, " _
                & "                  Data.ICC_VALUE, Data.CKD_OTHERVALUE,Data.PT_NO,Data.ICD_ENTDATE,E.ckc_type  " _
                & "             FROM  Checklistdetl A,  " _
                & "                  Checklistgroup B,  " _
                & "                  (   Select * from   " _
                & "                  ipchecklistmst_LOG C,  " _
                & "                  IPCHECKLISTDET_LOG D  " _
                & "                  where C.ICN_SLNO   =D.ICN_SLNO  " _
                & "                 AND C.LOG_SLNO = D.LOG_SLNO " _
                & "                  AND C.PT_NO(+) = " & If(Oraconn = "ORA", ":PT_NO", "?") & "  " _
                & "                  AND D.ICN_SLNO = '" & DynDto.IncSlno & "'" _
                & "                  AND D.CKD_LOGDATE = to_date('" & DynDto.EntryDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am')" _
                & "                  ) data,  " _
                & "                  Checklistmaster E" _
                & "            WHERE     A.CKG_CODE(+) = B.CKG_CODE AND B.CK_CODE=E.CK_CODE " _
                & "                  AND B.CK_CODE = " & If(Oraconn = "ORA", ":CK_CODE", "?") & "  " _
                & "                  AND CKG_STATUS = 'Y' " _
                & "                  AND nvl(NPAGENO,1)=" & If(Oraconn = "ORA", ":NPAGENO", "?") _
                & "                  AND A.CD_CODE =data.Cd_CODE(+)  " _
                & "       START WITH B.CPARENT_GROUP IS NULL  " _
                & "       CONNECT BY PRIOR B.CKG_CODE = B.CPARENT_GROUP  " _
                & "    ORDER SIBLINGS BY B.CKG_ORDER, A.CKD_ORDER   "
            If Oraconn = "ORA" Then
                objOraCommand.CommandText = str
                ' Only PT_NO, CK_CODE and NPAGENO are bound; the serial number and log time are
                ' already in the text.
                objOraCommand.Parameters.AddWithValue("PT_NO", If(DynDto.PatientNo, ""))
                objOraCommand.Parameters.AddWithValue("CK_CODE", If(DynDto.FormCode, ""))
                objOraCommand.Parameters.AddWithValue("NPAGENO", If(DynDto.PageNo, ""))
                Using sdrreader As OracleClient.OracleDataReader = objOraCommand.ExecuteReader()
                    dt.Load(sdrreader)
                End Using
                objOraConnection.Close()
            Else
                objCommand.CommandText = str
                objCommand.Parameters.AddWithValue("PT_NO", If(DynDto.PatientNo, ""))
                objCommand.Parameters.AddWithValue("CK_CODE", If(DynDto.FormCode, ""))
                objCommand.Parameters.AddWithValue("NPAGENO", If(DynDto.PageNo, ""))
                Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                    dt.Load(sdrreader)
                End Using
                objConnection.Close()
            End If
            LoadFormFromIpCheckListLog = dt
        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Load LoadFormFromIpCheckListLog()", Exp)
        Finally
            If Oraconn = "ORA" Then
                objOraCommand.Dispose()
                objOraConnection.Dispose()
            Else
                objCommand.Dispose()
                objConnection.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Removes an entry's detail and master rows and marks its log rows 'D' instead of deleting
    ''' them, all in one transaction. After this, GetIpCheckListLogSavePoints no longer lists the
    ''' entry's save points. It returns True on success and False on any error, without rethrowing.
    ''' </summary>
    Public Function DeleteDynamicFormListEntry(ByVal IcnSlNo As String) As Boolean
        Dim oCon As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim appSett As New AppSettings
        Dim oTnx As OleDb.OleDbTransaction
        Dim sQry As String = ""

        Try
            oCon.ConnectionString = appSett.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon
            oTnx = oCon.BeginTransaction
            oCmd.Transaction = oTnx
            ' The parameter is added once, before any CommandText. Every statement below has a
            ' single ? for ICN_SLNO, so the same bound value serves all four.
            oCmd.Parameters.AddWithValue("ICN_SLNO", If(IcnSlNo, ""))
            ' The details are deleted first, before the master row they belong to.
            sQry = "DELETE FROM IPCHECKLISTDET WHERE ICN_SLNO=?"
            oCmd.CommandText = sQry
            oCmd.ExecuteNonQuery()
            sQry = "DELETE FROM IPCHECKLISTMST WHERE ICN_SLNO=?"
            oCmd.CommandText = sQry
            oCmd.ExecuteNonQuery()
            sQry = "UPDATE IPCHECKLISTMST_LOG SET Log_Status='D' WHERE ICN_SLNO=?"
            oCmd.CommandText = sQry
            oCmd.ExecuteNonQuery()
            sQry = "UPDATE IPCHECKLISTDET_LOG SET CKD_LogStatus='D' WHERE ICN_SLNO=?"
            oCmd.CommandText = sQry
            oCmd.ExecuteNonQuery()
            oTnx.Commit()
            Return True
        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the comma-separated names of the forms that the doctor's department requires for
    ''' this page type and that still have no entry for the patient's visit. It returns an empty
    ''' string when nothing is required or every required form is filled, and Nothing when any step
    ''' fails.
    ''' </summary>
    Public Function CheckOPDocPageAccessOnDynPageDataEntry(ByVal PtNo As String, ByVal VscSlno As String, ByVal doCode As String, ByVal PgType As String) As String
        Dim appSett As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim dt, dtcheck As New DataTable
        Dim str As String
        Dim vlldoc As Integer = 0
        Dim ckls As String = ""
        Dim objRow As DataRow
        Dim sql As String = ""

        Try
            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            sClinicalUser = appSett.GetClinicalUser
            objCommand.Connection = objConnection

            ' The doctor reaches a department through SPECIALITY, from DOCTOR.SP_CODE to SP_CODE
            ' and then DP_CODE. Only rows with DDC_STATUS 'Y' count, and a null status counts as
            ' 'N'.
            sql = "select DEPTDYNmandat.DDC_CKCODE,"
            sql = sql & " CHECKLISTMASTER.CKL_NAME"
            sql = sql & " from  DEPTDYNmandat,SPECIALITY,DOCTOR,CHECKLISTMASTER"
            sql = sql & " where DOCTOR.SP_CODE=SPECIALITY.SP_CODE"
            sql = sql & " AND DEPTDYNmandat.DDC_DPCODE=SPECIALITY.DP_CODE "
            sql = sql & " AND DEPTDYNmandat.DDC_CKCODE=CHECKLISTMASTER.CK_CODE "
            sql = sql & " AND DOCTOR.DO_CODE=?"
            sql = sql & " AND DDC_TYPE=? "
            sql = sql & " AND nvl(DDC_STATUS,'N')='Y' "
            objCommand.CommandText = sql
            objCommand.Parameters.AddWithValue("DO_CODE", If(doCode, ""))
            objCommand.Parameters.AddWithValue("DDC_TYPE", If(PgType, ""))
            Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(sdrreader)
            End Using
            If dt.Rows.Count > 0 Then
                ' One existence query runs per required form on the same command. Parameters.Clear
                ' drops the previous values, so each query binds exactly visit, patient and form
                ' code in ? order.
                For Each objRow In dt.Rows
                    dtcheck = New DataTable
                    sql = "    SELECT IPCHECKLISTMST.ICN_SLNO,  "
                    sql = sql & "       IPCHECKLISTMST.PT_NO,  "
                    sql = sql & "       IPCHECKLISTMST.IP_NO ,  "
                    sql = sql & "       IPCHECKLISTMST.CK_CODE,  "
                    sql = sql & "       IPCHECKLISTMST.ICD_ENTDATE,  "
                    sql = sql & "       IPCHECKLISTMST.ICC_USCODE,  "
                    sql = sql & "       IPCHECKLISTMST.ICD_EDTDATE,  "
                    sql = sql & "       IPCHECKLISTMST.VSC_SLNO "
                    sql = sql & " FROM IPCHECKLISTMST "
                    sql = sql & " WHERE IPCHECKLISTMST.VSC_SLNO=? "
                    sql = sql & " AND   IPCHECKLISTMST.PT_NO=?"
                    sql = sql & " AND IPCHECKLISTMST.CK_CODE=? "
                    objCommand.CommandText = sql
                    objCommand.Parameters.Clear()
                    objCommand.Parameters.AddWithValue("VSC_SLNO", If(VscSlno, ""))
                    objCommand.Parameters.AddWithValue("PT_NO", If(PtNo, ""))
                    objCommand.Parameters.AddWithValue("CK_CODE", objRow.Item("DDC_CKCODE"))
                    Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                        dtcheck.Load(sdrreader)
                    End Using
                    ' A form counts as missing only when no IPCHECKLISTMST row exists for this
                    ' visit, patient and form. With forms A, B and C required and only B entered,
                    ' the result is 'A, C'.
                    If dtcheck.Rows.Count = 0 Then
                        If ckls.Trim.Length = 0 Then
                            ckls = objRow.Item("CKL_NAME")
                        Else
                            ckls = ckls & ", " & objRow.Item("CKL_NAME")
                        End If
                    End If
                Next
                Return ckls
            Else
                Return ""
            End If

        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the real name and the user name, both INITCAP, of the user recorded on one entry's
    ''' master row, together with the user code. SerialNo is an Integer written into the SQL text,
    ''' and an unknown serial gives an empty table.
    ''' </summary>
    Public Function GetUserDetails(ByVal SerialNo As Integer) As DataTable
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim Sql As String = ""

        Try
            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            sClinicalUser = appSett.GetClinicalUser

            objCommand.Connection = objConnection

            Sql = "SELECT INITCAP(USERS.USC_REALNAME) REALNAME,INITCAP(USERS.USC_NAME) USERNAME,IPCHECKLISTMST.ICC_USCODE " _
            & " FROM IPCHECKLISTMST,USERS" _
            & " WHERE IPCHECKLISTMST.ICC_USCODE=USERS.US_CODE" _
            & " AND IPCHECKLISTMST.ICN_SLNO=" & SerialNo & ""

            objCommand.CommandText = Sql
            Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(sdrreader)
            End Using

            objConnection.Close()
            GetUserDetails = dt
        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Throw New Exception("Failed to Load GetUserDetails()", Exp)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Makes sure a table exists with the columns described by the items. Each non-empty TableField
    ''' is a column definition, and the definitions are joined with commas. If the table is absent
    ''' it is created with all of them; otherwise only the definitions whose column is not yet
    ''' present are added with ALTER TABLE. On success no value is assigned, so the caller receives
    ''' Nothing; any failure returns an empty string.
    ''' </summary>
    Public Function CreateDynTable(ByRef _DynDtoMastDet As List(Of DynDto)) As String
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim objTransaction As Data.OleDb.OleDbTransaction
        Dim objclassDbFunctions As New ClassDbFunctions
        Dim str As String = ""
        Dim TABLENAME As String = ""
        Dim TABLEFIELD As String = ""
        Dim oDT As New DataTable
        Dim oDTColum As New DataTable

        Try
            sClinicalUser = appSett.GetClinicalUser

            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            objTransaction = objConnection.BeginTransaction()
            objCommand.Transaction = objTransaction
            For Each _DynDtoDet As DynDto In _DynDtoMastDet
                If _DynDtoDet.TableField <> "" Then
                    If TABLEFIELD <> "" Then TABLEFIELD = TABLEFIELD & ","
                    TABLEFIELD = TABLEFIELD & _DynDtoDet.TableField
                End If
                ' The table name is taken from every item in turn, so the last item decides it.
                ' Spaces are removed and the result is cut to 20 characters, so 'Vital Signs
                ' Chart' becomes 'VitalSignsChart'.
                TABLENAME = Left(_DynDtoDet.Tablename.Replace(" ", ""), 20)
            Next

            ' The existence check uses the upper-cased name under a fixed owner. Oracle stores
            ' unquoted names in upper case, so 'VitalSignsChart' is looked up as
            ' 'VITALSIGNSCHART'.
            str = "SELECT table_name FROM all_tables where owner='SYSATRO' and table_name=?"
            objCommand.CommandText = str
            objCommand.Parameters.AddWithValue("TABLE_NAME", TABLENAME.ToUpper)
            Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                oDT.Load(sdrreader)
            End Using
            If oDT.Rows.Count = 0 Then
                ' The name and column definitions are concatenated into the DDL because object
                ' names and types cannot be bound as parameters.
                str = "CREATE TABLE " & TABLENAME & "("
                str = str & TABLEFIELD
                str = str & ")"
                objCommand.CommandText = str
                objCommand.Parameters.Clear()
                objCommand.ExecuteNonQuery()
            Else
                ' Parameters are not cleared before this query, so its single ? reuses the
                ' upper-cased table name bound for the existence check.
                str = "select COLUMN_NAME from ALL_TAB_COLUMNS where TABLE_NAME=?"
                objCommand.CommandText = str

                Using sdrreader As OleDbDataReader = objCommand.ExecuteReader()
                    oDTColum.Load(sdrreader)
                End Using
                Dim pg As Integer = 1
                For Each _DynDtoDet As DynDto In _DynDtoMastDet
                    For Each oitemrow As DataRow In oDTColum.Rows
                        If _DynDtoDet.TableField <> "" Then
                            ' The column name is the text of TableField before its first space,
                            ' upper-cased with spaces stripped, so 'weight NUMBER(5)' gives
                            ' 'WEIGHT'; a definition with no space yields an empty name and never
                            ' matches. A matched definition is removed from TABLEFIELD along with
                            ' its following comma, except for the last item in the list.
                            If oitemrow.Item("COLUMN_NAME") = _DynDtoDet.TableField.Substring(0, InStr(_DynDtoDet.TableField, " ")).ToUpper().Replace(" ", "") Then
                                If pg = _DynDtoMastDet.Count Then
                                    TABLEFIELD = TABLEFIELD.Replace(_DynDtoDet.TableField, "")
                                Else

                                    TABLEFIELD = TABLEFIELD.Replace(_DynDtoDet.TableField & ",", "")
                                End If
                            End If
                        End If
                    Next
                    pg = pg + 1
                Next
                ' When every defined column already exists, TABLEFIELD ends up empty and no ALTER
                ' is issued.
                If TABLEFIELD <> "" Then
                    str = "ALTER TABLE " & TABLENAME & " ADD("
                    str = str & TABLEFIELD
                    str = str & ")"
                    objCommand.CommandText = str
                    objCommand.Parameters.Clear()
                    objCommand.ExecuteNonQuery()
                End If
            End If

            objTransaction.Commit()
            objConnection.Close()

        Catch Exp As Exception
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return ""
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes one row of form values into the table built by CreateDynTable. It first removes the
    ''' row already stored for the same form, patient, visit or admission, doctor and SLNO, then
    ''' inserts the item values followed by the fixed identifying columns. It returns Nothing on
    ''' success and an empty string on failure.
    ''' </summary>
    Public Function SaveDynTable(ByRef _DynDtoMastDet As List(Of DynDto), ByRef _DynDtoMast As DynDto) As String
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim objTransaction As Data.OleDb.OleDbTransaction
        Dim objclassDbFunctions As New ClassDbFunctions
        Dim str As String = ""
        Dim TABLENAME As String = ""
        Dim TABLEFIELD As String = ""
        Dim TABLEVALUE As String = ""
        Dim lstValues As New List(Of String)
        Dim oDT As New DataTable
        Try
            sClinicalUser = appSett.GetClinicalUser

            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            objTransaction = objConnection.BeginTransaction()
            objCommand.Transaction = objTransaction
            For Each _DynDtoDet As DynDto In _DynDtoMastDet
                If TABLEFIELD <> "" Then TABLEFIELD = TABLEFIELD & ","
                ' Here TableField is used as a bare column name with '/' removed. Each item adds
                ' one ? and one TableValue, so the placeholders and lstValues keep the same length
                ' and order as the columns.
                TABLEFIELD = TABLEFIELD & _DynDtoDet.TableField.Replace("/", "")
                TABLENAME = Left(_DynDtoDet.Tablename.Replace(" ", ""), 20)
                If TABLEVALUE <> "" Then TABLEVALUE = TABLEVALUE & ","
                TABLEVALUE = TABLEVALUE & "?"
                lstValues.Add(_DynDtoDet.TableValue)
            Next
            'Delete Exist Entry
            str = "DELETE FROM  " & TABLENAME & " WHERE "
            str = str & "CK_CODE=? AND PT_NO=? "
            objCommand.Parameters.AddWithValue("CK_CODE", If(_DynDtoMast.FormCode, ""))
            objCommand.Parameters.AddWithValue("PT_NO", If(_DynDtoMast.PatientNo, ""))
            ' OPIP "OP" narrows the delete by visit number; any other value narrows it by
            ' admission number.
            If _DynDtoMast.OPIP = "OP" Then
                str = str & "AND VSC_SLNO=? "
                objCommand.Parameters.AddWithValue("VSC_SLNO", If(_DynDtoMast.VistSlno, ""))
            Else
                str = str & "AND IP_NO=? "
                objCommand.Parameters.AddWithValue("IP_NO", If(_DynDtoMast.IpNo, ""))
            End If
            ' DynSlno is written into the text, so the delete uses the value passed in, before any
            ' new number is allocated below.
            str = str & "AND DO_CODE=? and SLNO=" & _DynDtoMast.DynSlno & " "
            objCommand.Parameters.AddWithValue("DO_CODE", If(_DynDtoMast.docode, ""))
            objCommand.CommandText = str
            objCommand.ExecuteNonQuery()
            objCommand.Parameters.Clear()
            If _DynDtoMast.DynSlno = Nothing Then 'slno
                ' nvl(max(slno),1)+1 gives 2 for an empty table and otherwise one above the
                ' highest, so a highest value of 7 gives 8. The number is returned through the
                ' ByRef DTO.
                str = "select nvl(max(slno),1)+1 from " & TABLENAME & ""
                objCommand.CommandText = str
                _DynDtoMast.DynSlno = objCommand.ExecuteScalar
            End If
            str = "INSERT INTO " & TABLENAME & "("
            ' VSC_SLNO and IP_NO are both written whatever OPIP is; only the delete above depends
            ' on it.
            str = str & TABLEFIELD & ",DO_CODE,PT_NO,VSC_SLNO,IP_NO,CK_CODE,EDT_DATE,SLNO"
            str = str & ")VALUES("
            str = str & TABLEVALUE & ",?,?, "
            str = str & "?,?,?,sysdate," & _DynDtoMast.DynSlno & ""
            str = str & ")"
            objCommand.CommandText = str
            ' All value parameters share the name VALUE. OleDb binds by position, so only order
            ' matters: item values first, then DO_CODE, PT_NO, VSC_SLNO, IP_NO and CK_CODE, as in
            ' the column list.
            For Each sValue As String In lstValues
                objCommand.Parameters.AddWithValue("VALUE", sValue)
            Next
            objCommand.Parameters.AddWithValue("DO_CODE", If(_DynDtoMast.docode, ""))
            objCommand.Parameters.AddWithValue("PT_NO", If(_DynDtoMast.PatientNo, ""))
            objCommand.Parameters.AddWithValue("VSC_SLNO", If(_DynDtoMast.VistSlno, ""))
            objCommand.Parameters.AddWithValue("IP_NO", If(_DynDtoMast.IpNo, ""))
            objCommand.Parameters.AddWithValue("CK_CODE", If(_DynDtoMast.FormCode, ""))
            objCommand.ExecuteNonQuery()

            objTransaction.Commit()
            objConnection.Close()

        Catch Exp As Exception
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return ""
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Stores form values as rows of the generic DYNTABLEDATA table instead of a per-form table. It
    ''' writes one row per item with its control id (TableField) and value, all sharing DTN_SLNO and
    ''' tagged with doctor, patient, visit, admission, form and entry serial. Nothing is deleted
    ''' first. It returns Nothing on success and an empty string on failure.
    ''' </summary>
    Public Function SaveDynTableData(ByRef _DynDtoMastDet As List(Of DynDto), ByRef _DynDtoMast As DynDto) As String
        Dim appSett As New AppSettings
        Dim objConnection As New Data.OleDb.OleDbConnection
        Dim objCommand As New Data.OleDb.OleDbCommand
        Dim objTransaction As Data.OleDb.OleDbTransaction
        Dim objclassDbFunctions As New ClassDbFunctions
        Dim str As String = ""
        Dim TABLENAME As String = ""
        Dim TABLEFIELD As String = ""
        Dim TABLEVALUE As String = ""
        Dim oDT As New DataTable
        Try
            sClinicalUser = appSett.GetClinicalUser

            objConnection.ConnectionString = appSett.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            objTransaction = objConnection.BeginTransaction()
            objCommand.Transaction = objTransaction
            If _DynDtoMast.DynSlno = Nothing Then
                ' Numbering works as in SaveDynTable: 2 for an empty table, otherwise one above
                ' the highest DTN_SLNO. The number is handed back through the ByRef DTO.
                str = "select nvl(max(DTN_SLNO),1)+1 from DYNTABLEDATA"
                objCommand.CommandText = str
                _DynDtoMast.DynSlno = objCommand.ExecuteScalar
            End If
            For Each _DynDtoDet As DynDto In _DynDtoMastDet
                str = "INSERT INTO DYNTABLEDATA(DTN_SLNO,DTC_DATA,DTC_CTRLID,do_code,pt_no,vsc_slno,ip_no,ck_code,EDT_DATE,ICN_SLNO) values("
                str = str & "" & _DynDtoMast.DynSlno & ","
                str = str & "?,?,?,?, "
                ' DynSlno and IncSlno are written into the text; the seven values between them are
                ' bound in ? order.
                str = str & "?,?,?,sysdate," & _DynDtoMast.IncSlno & ")"
                objCommand.CommandText = str
                objCommand.Parameters.Clear()
                objCommand.Parameters.AddWithValue("DTC_DATA", _DynDtoDet.TableValue)
                objCommand.Parameters.AddWithValue("DTC_CTRLID", If(_DynDtoDet.TableField, ""))
                objCommand.Parameters.AddWithValue("DO_CODE", If(_DynDtoMast.docode, ""))
                objCommand.Parameters.AddWithValue("PT_NO", If(_DynDtoMast.PatientNo, ""))
                objCommand.Parameters.AddWithValue("VSC_SLNO", If(_DynDtoMast.VistSlno, ""))
                objCommand.Parameters.AddWithValue("IP_NO", If(_DynDtoMast.IpNo, ""))
                objCommand.Parameters.AddWithValue("CK_CODE", If(_DynDtoMast.FormCode, ""))
                objCommand.ExecuteNonQuery()
            Next

            objTransaction.Commit()
            objConnection.Close()

        Catch Exp As Exception
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return ""
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
#End Region

End Class
