' Handles the department and general approval steps for indents. Each public method opens its own
' OleDb connection and builds SQL with positional ? markers. On any exception it logs through
' AppSettings.SaveTextToFile and returns False or Nothing instead of throwing. The write methods
' run in one transaction and commit only at the end, so a failure rolls back everything they did.
' INTENTAUTH rows are inserted or updated by source serial number and type, and approval flags are
' set on STRMEDMAST and STRMEDDETL. Pending item lines and INTENTAUTH key values are read back.
' When GetHospitalSettings.CentralHospital is on, every statement outside GetKeyVal also filters
' or stores the hospital code.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class IndentDAL

#Region "Private Data"

#End Region

    ''' <summary>
    ''' Looks for INTENTAUTH rows matching the source serial and type, plus the hospital code on a
    ''' central hospital. If none exist, it inserts a row with AicSlno as its key, SYSDATE as its
    ''' date and the session user. Otherwise it updates status and user on the earliest match.
    ''' Returns True only when the write touched at least one row and the commit succeeded.
    ''' </summary>
    Public Function InsertGenIndentAuth(ByVal AppScrslno As String, ByVal AicSlno As String, ByVal concat As String, ByVal Iactype As String, ByVal IacStatus As String, ByVal Uscode As String, ByVal Mhcode As String) As Boolean
        Dim ocnxn As OleDbConnection = New OleDbConnection
        Dim ocmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim trans As OleDbTransaction
        Dim AppSettings As New AppSettings
        Dim rowsAffected As Integer = 0
        Dim strsql As String
        Dim dt As New DataTable
        Dim num As String
        Try
            ocnxn.ConnectionString = AppSettings.GetConnectionString
            ocnxn.Open()

            ocmd.Connection = ocnxn
            ' The lookup and the write share one transaction. The command must carry it, because
            ' OleDb will not run a command on a connection with a pending transaction unless that
            ' transaction is set on the command.
            trans = ocnxn.BeginTransaction()
            ocmd.Transaction = trans

            strsql = "SELECT AIC_SLNO FROM INTENTAUTH "
            strsql = strsql & " WHERE SRC_SLNO=? "
            ' OleDb binds parameters by position, not by name. Each AddIndentParameter call
            ' therefore sits right next to the SQL fragment whose ? it fills, and the call order
            ' must follow the order of the markers.
            AddIndentParameter(ocmd, AppScrslno)
            strsql = strsql & " AND  IAC_TYPE=? "
            AddIndentParameter(ocmd, Iactype)
            If GetHospitalSettings.CentralHospital Then
                strsql = strsql & " AND  IAC_MHCODE=? "
                AddIndentParameter(ocmd, Mhcode)
            End If
            ' Sorting by IAD_DATE makes row 0 the oldest match, and that is the row the update
            ' branch targets.
            strsql = strsql & " ORDER BY IAD_DATE "
            ocmd.CommandText = strsql

            Using dr As OleDbDataReader = ocmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ' The same command object is reused for the write. Leftover lookup parameters would
            ' shift every positional binding of the next statement.
            ocmd.Parameters.Clear()
            If dt.Rows.Count = 0 Then
                ' The column list and the value markers grow together. Without central mode this
                ' gives "(?, ?, SYSDATE,?,? ,? )" with five parameters. Central mode adds
                ' IAC_MHCODE and ",?)" for a sixth.
                strsql = "INSERT INTO INTENTAUTH (SRC_SLNO,AIC_SLNO,IAD_DATE,IAC_TYPE,IAC_STATUS,US_CODE "

                If GetHospitalSettings.CentralHospital Then
                    strsql = strsql & ",IAC_MHCODE "
                End If
                strsql = strsql & " ) VALUES (?, ?,"
                AddIndentParameter(ocmd, AppScrslno.Trim)
                AddIndentParameter(ocmd, AicSlno.Trim)

                strsql = strsql & " SYSDATE,?,? ,? "
                AddIndentParameter(ocmd, Iactype)
                AddIndentParameter(ocmd, IacStatus)
                ' The user code comes from the current HTTP session, so this only works inside a
                ' web request. A missing session value is sent as NULL.
                AddIndentParameter(ocmd, HttpContext.Current.Session("UserCode"))
                If GetHospitalSettings.CentralHospital Then
                    strsql = strsql & " ,?) "
                    AddIndentParameter(ocmd, Mhcode)

                Else
                    strsql = strsql & " ) "

                End If
                ocmd.CommandText = strsql
                rowsAffected = ocmd.ExecuteNonQuery()
            Else

                ' Takes the key of the oldest matching row so the update below can narrow to that
                ' key.
                num = dt(0).Item("AIC_SLNO")

                ' Parameter order is status, user, serial, type, key, then hospital code when in
                ' central mode. It matches the ? markers as the WHERE clause is extended.
                strsql = "UPDATE INTENTAUTH SET INTENTAUTH.IAC_STATUS=? ," & "US_CODE=? WHERE " & "SRC_SLNO=? and " & "IAC_TYPE=?"
                AddIndentParameter(ocmd, IacStatus)
                AddIndentParameter(ocmd, HttpContext.Current.Session("UserCode"))
                AddIndentParameter(ocmd, AppScrslno)
                AddIndentParameter(ocmd, Iactype)
                strsql = strsql & " And  AIC_SLNO = ?"
                AddIndentParameter(ocmd, num)
                If GetHospitalSettings.CentralHospital Then
                    strsql = strsql & " And  IAC_MHCODE = ?"
                    AddIndentParameter(ocmd, Mhcode)
                End If
                ocmd.CommandText = strsql
                rowsAffected = ocmd.ExecuteNonQuery()
            End If

            ' A write that matched nothing is treated as failure. Throwing sends control to the
            ' catch block, which rolls back and returns False.
            If (rowsAffected = 0) Then
                Throw New Exception("INTENTAUTH NOT UPDATED")
            End If

            trans.Commit()
            Return True
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' trans stays Nothing if opening the connection or starting the transaction failed, so
            ' rollback is attempted only when a transaction actually began.
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            ocmd.Dispose()
            ocnxn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Follows the same insert-or-update path as InsertGenIndentAuth, but the type is always "D"
    ''' and keyval supplies the new row's AIC_SLNO. keyval is trimmed, so the padded string from
    ''' GetKeyVal's next-key query can be passed directly.
    ''' </summary>
    Public Function InsertAuthDetails(ByVal srcslno As String, ByVal keyval As String, ByVal concat As String, ByVal Iac_Status As String, ByVal Mhcode As String) As Boolean
        Dim ocnxn As OleDbConnection = New OleDbConnection
        Dim ocmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim trans As OleDbTransaction
        Dim AppSettings As New AppSettings
        Dim rowsAffected As Integer = 0
        Dim strsql As String
        Dim dt As New DataTable
        Dim iactype As String
        Dim num As String
        Try
            ocnxn.ConnectionString = AppSettings.GetConnectionString
            ocnxn.Open()

            ocmd.Connection = ocnxn
            trans = ocnxn.BeginTransaction()
            ocmd.Transaction = trans
            ' Fixing the type at "D" pairs this method with GetKeyVal's default mode, which reads
            ' back type 'D' rows whose status is 'N'.
            iactype = "D"
            strsql = "SELECT AIC_SLNO FROM INTENTAUTH "
            strsql = strsql & " WHERE SRC_SLNO=? "
            AddIndentParameter(ocmd, srcslno)
            strsql = strsql & " AND  IAC_TYPE=? "
            AddIndentParameter(ocmd, iactype)
            If GetHospitalSettings.CentralHospital Then
                strsql = strsql & " AND  IAC_MHCODE=? "
                AddIndentParameter(ocmd, Mhcode)
            End If
            strsql = strsql & " ORDER BY IAD_DATE "
            ocmd.CommandText = strsql

            Using dr As OleDbDataReader = ocmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ocmd.Parameters.Clear()
            If dt.Rows.Count = 0 Then
                strsql = "INSERT INTO INTENTAUTH (SRC_SLNO,AIC_SLNO,IAD_DATE,IAC_TYPE,IAC_STATUS,US_CODE "

                If GetHospitalSettings.CentralHospital Then
                    strsql = strsql & ",IAC_MHCODE "
                End If
                strsql = strsql & " ) VALUES (?, ?,"
                AddIndentParameter(ocmd, srcslno.Trim)
                AddIndentParameter(ocmd, keyval.Trim)

                strsql = strsql & " SYSDATE,?,? ,? "
                AddIndentParameter(ocmd, iactype)
                AddIndentParameter(ocmd, Iac_Status)
                AddIndentParameter(ocmd, HttpContext.Current.Session("UserCode"))
                If GetHospitalSettings.CentralHospital Then
                    strsql = strsql & " ,?) "
                    AddIndentParameter(ocmd, Mhcode)

                Else
                    strsql = strsql & " ) "

                End If
                ocmd.CommandText = strsql
                rowsAffected = ocmd.ExecuteNonQuery()
            Else
                num = dt(0).Item("AIC_SLNO")

                strsql = "UPDATE INTENTAUTH SET INTENTAUTH.IAC_STATUS=? ," & "US_CODE=? WHERE " & "SRC_SLNO=? and " & "IAC_TYPE=?"
                AddIndentParameter(ocmd, Iac_Status)
                AddIndentParameter(ocmd, HttpContext.Current.Session("UserCode"))
                ' Here the serial is trimmed in the WHERE clause as well as on insert.
                AddIndentParameter(ocmd, srcslno.Trim())
                AddIndentParameter(ocmd, iactype)
                strsql = strsql & " And  AIC_SLNO = ?"
                AddIndentParameter(ocmd, num)
                If GetHospitalSettings.CentralHospital Then
                    strsql = strsql & " And  IAC_MHCODE = ?"
                    AddIndentParameter(ocmd, Mhcode)
                End If
                ocmd.CommandText = strsql
                rowsAffected = ocmd.ExecuteNonQuery()
            End If

            If (rowsAffected = 0) Then
                Throw New Exception("INTENTAUTH NOT UPDATED")
            End If

            trans.Commit()
            Return True
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            ocmd.Dispose()
            ocnxn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Marks the indent header in STRMEDMAST as department-approved when GenAppr is "D", or
    ''' general-approved when it is "G". Any other GenAppr leaves the command text empty, so
    ''' ExecuteNonQuery throws and the method logs and returns False. The affected row count is not
    ''' checked, so a serial that matches nothing still returns True.
    ''' </summary>
    Public Function UpdateMasterDetails(ByVal key As String, ByVal MHCode As String, ByVal GenAppr As String) As Boolean
        Dim ocnxn As OleDbConnection = New OleDbConnection
        Dim ocmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim trans As OleDbTransaction
        Dim AppSettings As New AppSettings
        Dim GenApprStr As String

        Try
            ocnxn.ConnectionString = AppSettings.GetConnectionString
            ocnxn.Open()

            ocmd.Connection = ocnxn
            trans = ocnxn.BeginTransaction()
            ocmd.Transaction = trans

            ' The two branches differ only in the flag column; the parameter order is key, then
            ' hospital code.
            If GenAppr = "D" Then
                GenApprStr = "UPDATE STRMEDMAST SET SRD_DEPAUTH='Y'  WHERE SRC_SLNO=? "
                AddIndentParameter(ocmd, key)
                If GetHospitalSettings.CentralHospital Then
                    GenApprStr = GenApprStr & " AND SRC_MHCODE= ? "
                    AddIndentParameter(ocmd, MHCode)
                End If
            End If

            If GenAppr = "G" Then
                GenApprStr = "UPDATE STRMEDMAST SET SRD_GENAUTH='Y' WHERE SRC_SLNO=?  "
                AddIndentParameter(ocmd, key)
                If GetHospitalSettings.CentralHospital Then
                    GenApprStr = GenApprStr & " AND SRC_MHCODE= ? "
                    AddIndentParameter(ocmd, MHCode)
                End If
            End If
            ocmd.CommandText = GenApprStr
            ocmd.ExecuteNonQuery()
            trans.Commit()
            Return True
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            ocmd.Dispose()
            ocnxn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets one item line in STRMEDDETL, matched on serial and item code, to the given status and
    ''' quantity. genAppr "D" writes the department flag and "G" the general flag. Any other value
    ''' leaves no command text and ends in the logged False path. Zero matched rows still returns
    ''' True.
    ''' </summary>
    Public Function UpdateApproveDetails(ByVal StrStatus As String, ByVal Qty As String, ByVal key As String, ByVal Itcode As String, ByVal MHCode As String, ByVal genAppr As String) As Boolean
        Dim ocnxn As OleDbConnection = New OleDbConnection
        Dim ocmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim trans As OleDbTransaction
        Dim AppSettings As New AppSettings
        Dim StrMedDetlupdate As String

        Try
            ocnxn.ConnectionString = AppSettings.GetConnectionString
            ocnxn.Open()

            ocmd.Connection = ocnxn
            trans = ocnxn.BeginTransaction()
            ocmd.Transaction = trans

            If genAppr = "D" Then
                ' Parameter order is status, quantity, serial, item code, then hospital code in
                ' central mode.
                StrMedDetlupdate = "update strmeddetl set SRD_DEPAUTH=?,SRN_QTY=?" & " where SRC_SLNO=? " & "and IT_CODE=? "
                AddIndentParameter(ocmd, StrStatus)
                AddIndentParameter(ocmd, Qty)
                AddIndentParameter(ocmd, key)
                AddIndentParameter(ocmd, Itcode)
                If GetHospitalSettings.CentralHospital Then
                    StrMedDetlupdate = StrMedDetlupdate & " AND SDC_MHCODE= ? "
                    AddIndentParameter(ocmd, MHCode)
                End If
            End If

            If genAppr = "G" Then
                StrMedDetlupdate = "update strmeddetl set SRD_GENAUTH=?,SRN_QTY=?" & " where SRC_SLNO=? " & "and IT_CODE=?  "
                AddIndentParameter(ocmd, StrStatus)
                AddIndentParameter(ocmd, Qty)
                AddIndentParameter(ocmd, key)
                AddIndentParameter(ocmd, Itcode)
                If GetHospitalSettings.CentralHospital Then
                    StrMedDetlupdate = StrMedDetlupdate & " AND SDC_MHCODE= ? "
                    AddIndentParameter(ocmd, MHCode)
                End If
            End If

            ocmd.CommandText = StrMedDetlupdate
            ocmd.ExecuteNonQuery()
            trans.Commit()
            Return True
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            ocmd.Dispose()
            ocnxn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the lines of one indent that are department-approved ('Y'), neither general-approved
    ''' nor rejected, and not cancelled at line or header level. Each line comes with item,
    ''' category, unit, stock and pack-size figures, sorted by item description. Returns Nothing if
    ''' the query fails.
    ''' </summary>
    Public Function GetGeneralApprItemDetails(ByVal SrcSlno As String, ByVal st_code As String, ByVal mhcode As String, ByVal srcreqto As String, ByVal Outletcode As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim ocmd As OleDb.OleDbCommand
        Dim ocnxn As OleDbConnection = New OleDbConnection
        ocmd = New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim bIsCenterHospital As Boolean
        Dim sCmdText As String = ""

        Try
            ocnxn.ConnectionString = AppSettings.GetConnectionString
            ocnxn.Open()
            sClinicalUser = AppSettings.GetClinicalUser
            ocmd.Connection = ocnxn
            bIsCenterHospital = GetHospitalSettings.CentralHospital

            sCmdText = " SELECT MEDDESC.ITC_ALIAS,STRMEDDETL.SR_NO,STRMEDDETL.SRC_SLNO,   "
            sCmdText = sCmdText & " MEDCATEGORY.MCC_DESC,STRMEDDETL.IT_CODE,MEDDESC.ITC_DESC,   "
            sCmdText = sCmdText & " ROUND( STRMEDDETL.SRN_QOH,2) SRN_QOH,ROUND( STRMEDDETL.SRN_QTY,2) SRN_QTY,"
            sCmdText = sCmdText & " DECODE(STRMEDDETL.SRD_DEPAUTH,'D','DEPARTMENT')AS DEPARTMENT,STRMEDDETL.SRN_REMARK , "
            ' A NULL general flag is read as 'N', so all four status columns come out 'FALSE'. A
            ' flag of 'P', for example, makes only PENDING 'TRUE'. The flags come back as strings,
            ' not booleans.
            sCmdText = sCmdText & " UOM.UNC_ALIAS, DECODE(NVL(STRMEDDETL.SRD_GENAUTH,'N'),'Y','TRUE','FALSE') APPROVED, "
            sCmdText = sCmdText & " DECODE(NVL(STRMEDDETL.SRD_GENAUTH,'N'),'P','TRUE','FALSE') PENDING, "
            sCmdText = sCmdText & " DECODE(NVL(STRMEDDETL.SRD_GENAUTH,'N'),'R','TRUE','FALSE') REJECTED, "
            sCmdText = sCmdText & " DECODE(NVL(STRMEDDETL.SRD_GENAUTH,'N'),'D','TRUE','FALSE') DEFFERED ,"
            sCmdText = sCmdText & " NVL (ITC_ASSESTITEM,'N') ITC_ASSESTITEM ,SRD_DEPAPPRDATE,SRC_DEPAPPUSCODE,SRD_GENAPPRDATE,SRC_GENAPPUSCODE,NVL(STRMEDDETL.SRD_GENAUTH,'N') SRD_GENAUTH,"

            ' ITN_QOH depends on where the indent is requested from. When SRC_REQTO is 'P', it is
            ' the stock in the pharmacy named on the header. Otherwise it is the stock in the
            ' header's store. A missing stock row counts as 0, and each subquery must return at
            ' most one row.
            sCmdText = sCmdText & " DECODE(SRC_REQTO,'P',"

            sCmdText = sCmdText & " NVL(      ( SELECT ITN_QOH FROM PHAMEDDETL,PHARMACY                   "
            sCmdText = sCmdText & "              WHERE PHARMACY.OU_CODE = PHAMEDDETL.OU_CODE              "
            sCmdText = sCmdText & "                AND  PHARMACY.PH_CODE=STRMEDMAST.SRC_PHACODE           "
            sCmdText = sCmdText & "                AND  IT_CODE=STRMEDDETL.IT_CODE                ),0),   "
            sCmdText = sCmdText & " NVL(  (SELECT ITN_QOH FROM PSTMEDDETL WHERE ST_CODE=STRMEDMAST.ST_CODE AND  IT_CODE=STRMEDDETL.IT_CODE )  ,0)"
            sCmdText = sCmdText & " ) ITN_QOH,"


            ' Store stock value is store quantity times MRP, with NULLs taken as 0. For example,
            ' 12 units at an MRP of 5.50 give 66.
            sCmdText = sCmdText & " (NVL(  (SELECT ITN_QOH FROM PSTMEDDETL WHERE ST_CODE=STRMEDMAST.ST_CODE AND  IT_CODE=STRMEDDETL.IT_CODE )  ,0) * NVL(MEDDESC.ITN_MRP,0)) STORESTOCKVAL,"

            sCmdText = sCmdText & " NVL(      ( SELECT ITN_QOH FROM PHAMEDDETL,OUTLET                   "
            sCmdText = sCmdText & "              WHERE OUTLET.OU_CODE = PHAMEDDETL.OU_CODE              "
            sCmdText = sCmdText & "                AND  OUTLET.OU_CODE=STRMEDMAST.OU_CODE           "
            sCmdText = sCmdText & "                AND  IT_CODE=STRMEDDETL.IT_CODE                ),0) OUTLETSTOCK,   "

            ' A strip or pack size that is NULL or 0 is treated as 1, which avoids zero
            ' multipliers. With strip 10 and pack 0, MEDSTRIPS is 10 and MEDBOX is 10 × 1 = 10.
            sCmdText = sCmdText & " DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) MEDSTRIPS,"
            sCmdText = sCmdText & " DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) * DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)) MEDBOX,"

            ' When no unit-specific quantity is stored, SRN_UOMQTY falls back to the plain
            ' quantity.
            sCmdText = sCmdText & " NVL(STRMEDDETL.SRC_UOMTYPE,'N')SRC_UOMTYPE,NVL(STRMEDDETL.SRN_UOMQTY,STRMEDDETL.SRN_QTY)SRN_UOMQTY  "
            sCmdText = sCmdText & " FROM  STRMEDDETL, MEDDESC, MEDCATEGORY,UOM,STRMEDMAST   "


            ' Bound first; outlet and hospital parameters follow in the order their markers are
            ' appended below.
            sCmdText = sCmdText & " WHERE STRMEDDETL.SRC_SLNO=? "
            AddIndentParameter(ocmd, SrcSlno)
            sCmdText = sCmdText & " AND NVL(STRMEDDETL.SRD_DEPAUTH,'N') = 'Y' "
            sCmdText = sCmdText & " AND NVL(STRMEDDETL.SRD_GENAUTH,'N') NOT IN('Y','R') "
            sCmdText = sCmdText & " AND UOM.UN_CODE=MEDDESC.UN_CODE"
            sCmdText = sCmdText & " AND STRMEDDETL.SRC_SLNO= STRMEDMAST.SRC_SLNO "
            sCmdText = sCmdText & " AND STRMEDDETL.IT_CODE= MEDDESC.IT_CODE AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE "
            sCmdText = sCmdText & " AND NVL(STRMEDDETL.SRC_CANCEL,'N')= 'N' "
            sCmdText = sCmdText & " AND NVL(STRMEDMAST.SRC_CANCEL,'N')= 'N' "
            ' With "ALL", the lines are limited to active outlets assigned to the session user for
            ' module 'IT', where a NULL module counts as 'IT'. Any other value must equal the
            ' header's outlet code. In central mode with "ALL" the parameters run serial,
            ' hospital, user, hospital.
            If Outletcode = "ALL" Then
                sCmdText = sCmdText & " AND STRMEDMAST.OU_CODE IN ( "
                sCmdText = sCmdText & " SELECT OUTLET.OU_CODE "
                sCmdText = sCmdText & "    FROM OUTLET,ASSIGN_OUTLET "
                sCmdText = sCmdText & "   WHERE     OUTLET.OUC_STATUS = 'Y'  "
                sCmdText = sCmdText & "   AND  OUTLET.OU_CODE=ASSIGN_OUTLET.OU_CODE  "
                sCmdText = sCmdText & "   AND  NVL(ASSIGN_OUTLET.OUC_CMODULE,'IT')='IT'  "
                If bIsCenterHospital Then
                    sCmdText = sCmdText & "         AND OUC_MHCODE = ? "
                    AddIndentParameter(ocmd, mhcode)
                End If
                sCmdText = sCmdText & "         AND ASSIGN_OUTLET.US_CODE = ? "
                AddIndentParameter(ocmd, HttpContext.Current.Session("UserCode"))
                sCmdText = sCmdText & " ) "
            Else
                sCmdText = sCmdText & " AND STRMEDMAST.OU_CODE = ? "
                AddIndentParameter(ocmd, Outletcode)
            End If


            If bIsCenterHospital Then
                sCmdText = sCmdText & " AND STRMEDDETL.SDC_MHCODE=?"
                AddIndentParameter(ocmd, mhcode)
            End If
            sCmdText = sCmdText & " ORDER BY  MEDDESC.ITC_DESC"
            ocmd.CommandText = sCmdText

            Using dr As OleDbDataReader = ocmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ' The connection is closed once the rows are loaded into the DataTable; Finally still
            ' disposes both objects.
            ocnxn.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            ocmd.Dispose()
            ocnxn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' In the default mode, returns the AIC_SLNO of type 'D' rows with status 'N' for the serial,
    ''' as column keyval. Any other mode returns the next key for that serial instead. A Nothing
    ''' mode also compares equal to "" in VB, so it takes the default branch.
    ''' </summary>
    Public Function GetKeyVal(ByVal SrcSlno As String, ByVal mode As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim sCmdText As String = ""
        Dim ocnxn As OleDbConnection = New OleDbConnection
        Dim ocmd As OleDb.OleDbCommand
        ocmd = New OleDb.OleDbCommand
        Dim dt As New DataTable

        Try
            ocnxn.ConnectionString = AppSettings.GetConnectionString
            ocnxn.Open()
            sClinicalUser = AppSettings.GetClinicalUser
            ocmd.Connection = ocnxn

            If mode = "" Then
                sCmdText = "select AIC_SLNO  keyval  from intentauth where IAC_TYPE='D' and IAC_STATUS='N'  and src_slno=?"


            Else
                ' The next key is the highest AIC_SLNO for the serial across all types, plus one,
                ' formatted to ten digits. Oracle's to_char leaves a leading sign space, so a
                ' maximum of '0000000041' gives ' 0000000042'. With no rows the NVL default yields
                ' 1.
                sCmdText = "select to_char(to_number(nvl(max(AIC_SLNO),'0000000000'))+1,'0000000000')  keyval from intentauth where intentauth.src_slno=?"

            End If
            AddIndentParameter(ocmd, SrcSlno)
            ocmd.CommandText = sCmdText
            Using dr As OleDbDataReader = ocmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ocnxn.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            ocmd.Dispose()
            ocnxn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The "?" name is only a label, since OleDb binds by position. Nothing becomes DBNull.Value so
    ''' that a missing value, such as an absent session key, goes to the database as NULL instead of
    ''' leaving the parameter unset.
    ''' </summary>
    Private Shared Sub AddIndentParameter(ByVal ocmd As OleDbCommand, ByVal value As Object)
        ocmd.Parameters.AddWithValue("?", If(value Is Nothing, DBNull.Value, value))
    End Sub

End Class
