' Reads and writes the resource rows of a theatre booking and supplies per-hospital lookup lists.
' It does this through OleDb against an Oracle schema, with positional ? parameters. The two
' assignment readers tag every row they return with the constants Saved = 1 and Removed = 0.
' SaveEquipmentsAssignments branches on those same two flags for each item to insert, reorder or
' delete equipment rows in one transaction. Each method opens and disposes its own connection, so
' calls share no state. On an exception the readers log through AppSettings.SaveTextToFile and
' return Nothing instead of a table, and the save rolls back and returns False.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web


Partial Public Class TheaterDAL

    ''' <summary>
    ''' Returns the doctor and nurse assignment rows of one theatre booking, limited to the hospital
    ''' code stored in the current session, with display names already formatted for showing.
    ''' </summary>
    Public Function GetResourceAssignmentsByTb_Slno(Optional ByVal TheatBookingSlNo As String = "") As DataTable
        Dim DT As New DataTable
        Dim objApp As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim StrSql As String = ""

        Try
            objOleDbConnection.ConnectionString = objApp.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            StrSql = ""

            ' The CASE yields an empty string when no doctor matched; otherwise it builds
            ' salutation plus name, with 'Dr.' as the default alias. For example, SAC_ALIAS null
            ' and DOC_NAME 'ABC DEF' give 'Dr. Abc Def', because INITCAP capitalises the first
            ' letter of each word.
            StrSql = " SELECT TB_SLNO,THEATBOOKRESOURCESDETL.DO_CODE,(CASE "
            StrSql &= " WHEN DOCTOR.DOC_NAME IS NOT NULL THEN INITCAP (NVL (SALUTATION.SAC_ALIAS, 'Dr.'))|| ' '|| INITCAP(DOCTOR.DOC_NAME) ELSE '' END) "
            StrSql &= " DOC_NAME,INITCAP (SPECIALITY.SPC_DESC) SPECIALITY,THEATBOOKRESOURCESDETL.NR_SLNO,INITCAP (NURSE.NR_NAME) NR_NAME, "
            StrSql &= " THEATBOOKRESOURCESDETL.TBN_ORDER Priority,THEATBOOKRESOURCESDETL.TBC_TYPE,1 Saved,0 Removed,THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE ResourcePriority"
            StrSql &= " FROM THEATBOOKRESOURCESDETL, DOCTOR, SPECIALITY, SALUTATION, NURSE "
            ' The (+) markers are Oracle outer joins, so an assignment row survives even without a
            ' doctor or nurse match. Speciality and salutation hang off the doctor, so they come
            ' back null when the doctor is missing.
            StrSql &= " WHERE THEATBOOKRESOURCESDETL.DO_CODE = DOCTOR.DO_CODE(+) "
            StrSql &= " AND THEATBOOKRESOURCESDETL.NR_SLNO = NURSE.NR_SLNO(+) "
            StrSql &= " AND DOCTOR.SP_CODE = SPECIALITY.SP_CODE(+) "
            StrSql &= " AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
            ' OleDb binds ? placeholders by position, not by name, so the two AddWithValue calls
            ' below must stay in this order: booking number first, hospital code second.
            StrSql &= " AND THEATBOOKRESOURCESDETL.TB_SLNO = ? AND THEATBOOKRESOURCESDETL.MH_CODE=? "

            objOleDbCommand.CommandText = StrSql
            objOleDbCommand.Parameters.AddWithValue("?", If(TheatBookingSlNo, ""))
            ' This reads the hospital code from the ASP.NET session, so the method only works
            ' inside a request that has session state. If falls back to an empty string when the
            ' value is Nothing.
            objOleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))

            ' DataTable.Load pulls every row before the Using block closes the reader, which
            ' happens before Finally disposes the command and connection.
            Using dr As OleDbDataReader = objOleDbCommand.ExecuteReader
                DT.Load(dr)
            End Using

            Return DT
        Catch ex As Exception

            ' Every method in this file logs the same way: the declaring type, method name,
            ' exception message and raw request URL. The text is passed to SaveTextToFile together
            ' with the exception.
            objApp.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Callers must tell a Nothing result (the query failed) apart from an empty DataTable
            ' (the query ran and matched no rows).
            Return Nothing
        Finally
            ' Finally runs on both the success path and the failure path, so the command and
            ' connection are released even after the early Return.
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists equipment of one category for a hospital, sorted by name. It can leave out one
    ''' already-selected code and narrow the list by a case-insensitive name fragment.
    ''' </summary>
    Public Function GetEquipmentsByType(ByVal EquipType As String, ByVal HoCode As String, Optional ByVal SelEquipmentCode As String = "", Optional ByVal SearchVal As String = "") As DataTable
        Dim DT As New DataTable
        Dim objApp As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim StrSql As String = ""

        Try
            objOleDbConnection.ConnectionString = objApp.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            StrSql = ""

            StrSql = " SELECT EQ_CODE, EQ_NAME, EQUIPMENT_TYPES.EQ_TYPE "
            StrSql &= "  FROM EQUIPMENTS, EQUIPMENT_TYPES "
            StrSql &= " WHERE EQUIPMENT_TYPES.EQ_TYPE_CODE = EQUIPMENTS.EQ_TYPE_CODE "
            StrSql &= "  AND EQUIPMENT_TYPES.CATEGORY = ? "
            StrSql &= "  AND EQUIPMENTS.EQC_MHCODE = ? "
            ' LNNVL is true when the condition is false or unknown. For example, SelEquipmentCode
            ' 'E01' removes only the E01 row. Rows where the comparison cannot be decided, such as
            ' a null EQ_CODE, are kept.
            StrSql &= "  AND LNNVL (EQ_CODE = ?) "
            ' Both sides are uppercased and the search text is wrapped in %, so a search value of
            ' 'ven' matches 'Ventilator' as well as 'OVEN'.
            StrSql &= "  AND UPPER (EQ_NAME) LIKE '%' || UPPER (?) || '%' "
            StrSql &= "  ORDER BY EQ_NAME ASC "

            objOleDbCommand.CommandText = StrSql
            ' The four parameters follow the placeholder order: category, hospital code, excluded
            ' code, then search text. A Nothing argument is replaced by an empty string before
            ' binding.
            objOleDbCommand.Parameters.AddWithValue("?", If(EquipType, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(HoCode, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(SelEquipmentCode, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(SearchVal, ""))

            Using dr As OleDbDataReader = objOleDbCommand.ExecuteReader
                DT.Load(dr)
            End Using

            Return DT
        Catch ex As Exception

            objApp.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Applies a list of equipment assignment changes in one transaction. It returns True after the
    ''' commit, or False after a rollback with the error logged.
    ''' </summary>
    Public Function SaveEquipmentsAssignments(ByVal EquipmentAssignList As List(Of ResourcesAssignmentDto))

        Dim objApp As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim objTran As OleDbTransaction
        Dim strSql As String = ""

        objConn.ConnectionString = objApp.GetConnectionString
        objConn.Open()
        objCmd.Connection = objConn
        ' Every statement in the loop runs on this one transaction, so either all items are
        ' applied or none are.
        objTran = objConn.BeginTransaction
        objCmd.Transaction = objTran
        Try

            ' The flags choose the action for each item. Saved = False inserts a new row. Saved
            ' with Removed = False only rewrites the priority order. Saved with Removed = True
            ' deletes the row.
            For Each assign As ResourcesAssignmentDto In EquipmentAssignList
                With assign
                    If .Saved = False Then

                        strSql = ""
                        ' DO_CODE and NR_SLNO get literal values instead of placeholders. That
                        ' leaves six ? markers, which map in order to booking, type, equipment,
                        ' order, user and hospital code.
                        strSql = "Insert into THEATBOOKRESOURCESDETL(TB_SLNO,"
                        strSql &= "  TBC_TYPE , "
                        strSql &= "  DO_CODE , "
                        strSql &= "  NR_SLNO , "
                        strSql &= "  EQ_CODE , "
                        strSql &= " TBN_ORDER , "
                        strSql &= " US_CODE , "
                        strSql &= " TBN_CREATEDDATE , MH_CODE )"
                        strSql &= " VALUES(? , "
                        strSql &= " ? , "
                        strSql &= "  '' , "
                        strSql &= "    ''  ,  "
                        strSql &= "  ? , "
                        strSql &= " ? , "
                        strSql &= " ? , "
                        ' SYSDATE stamps the creation time from the database server clock rather
                        ' than the web server's.
                        strSql &= "   SYSDATE,"
                        strSql &= "   ?)"
                        objCmd.CommandText = strSql
                        ' The same command object is reused for every item. Without Clear,
                        ' parameters from earlier items would pile up and shift the positional
                        ' binding.
                        objCmd.Parameters.Clear()
                        objCmd.Parameters.AddWithValue("?", If(.TheatBookSlNo, ""))
                        objCmd.Parameters.AddWithValue("?", If(.ResourceType, ""))
                        objCmd.Parameters.AddWithValue("?", If(.EquipmentCode, ""))
                        objCmd.Parameters.AddWithValue("?", .PriorityOrder)
                        objCmd.Parameters.AddWithValue("?", If(.UserCode, ""))
                        objCmd.Parameters.AddWithValue("?", If(.HoCode, ""))
                        objCmd.ExecuteNonQuery()
                    Else
                        ' For an existing row that is not being removed, only TBN_ORDER changes.
                        ' Booking, hospital and equipment code identify the row.
                        If .Removed = False Then
                            strSql = ""
                            strSql = "update THEATBOOKRESOURCESDETL set "
                            strSql &= "TBN_ORDER = ?  "
                            ' All rows sharing this booking, hospital and equipment code
                            ' combination are updated together.
                            strSql &= "      WHERE TB_SLNO = ? AND MH_CODE = ? AND EQ_CODE = ? "
                            objCmd.CommandText = strSql
                            objCmd.Parameters.Clear()
                            objCmd.Parameters.AddWithValue("?", .PriorityOrder)
                            objCmd.Parameters.AddWithValue("?", If(.TheatBookSlNo, ""))
                            objCmd.Parameters.AddWithValue("?", If(.HoCode, ""))
                            objCmd.Parameters.AddWithValue("?", If(.EquipmentCode, ""))
                            objCmd.ExecuteNonQuery()

                        Else
                            ' The delete uses the same three-column key as the update, so every
                            ' matching row for that equipment on the booking is removed.
                            strSql = ""
                            strSql = "     DELETE FROM THEATBOOKRESOURCESDETL "
                            strSql &= "      WHERE TB_SLNO = ? AND MH_CODE = ? AND EQ_CODE = ? "
                            objCmd.CommandText = strSql
                            objCmd.Parameters.Clear()
                            objCmd.Parameters.AddWithValue("?", If(.TheatBookSlNo, ""))
                            objCmd.Parameters.AddWithValue("?", If(.HoCode, ""))
                            objCmd.Parameters.AddWithValue("?", If(.EquipmentCode, ""))
                            Dim cnt As Integer = objCmd.ExecuteNonQuery()

                        End If

                    End If

                End With
            Next
            ' The commit runs only after every item succeeds. The first exception jumps straight
            ' to the rollback below.
            objTran.Commit()
            objConn.Close()
            Return True

        Catch Ex As Exception
            ' The rollback undoes the statements of earlier items in the list as well, not just
            ' the one that failed.
            objTran.Rollback()
            objApp.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + Ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return False
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the equipment assigned to one booking in one hospital, with name, type and priority,
    ''' flagged Saved = 1 and Removed = 0 to match what SaveEquipmentsAssignments expects.
    ''' </summary>
    Public Function GetEquipmentAssignmentsByTb_Slno(ByVal HoCode As String, Optional ByVal TheatBookingSlNo As String = "") As DataTable
        Dim DT As New DataTable
        Dim objApp As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim StrSql As String = ""

        Try
            objOleDbConnection.ConnectionString = objApp.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            StrSql = ""

            StrSql = " SELECT THEATBOOKRESOURCESDETL.EQ_CODE, EQ_NAME, EQ_TYPE,THEATBOOKRESOURCESDETL.TBN_ORDER Priority, 1 Saved, 0 Removed "
            StrSql &= "  FROM THEATBOOKRESOURCESDETL, EQUIPMENTS, EQUIPMENT_TYPES "
            ' These are inner joins, so an assignment row whose EQ_CODE is null or has no
            ' equipment and type record is left out. Doctor-only and nurse-only rows therefore do
            ' not appear unless they carry an equipment code that matches.
            StrSql &= " WHERE     THEATBOOKRESOURCESDETL.EQ_CODE = EQUIPMENTS.EQ_CODE "
            StrSql &= "       AND EQUIPMENTS.EQ_TYPE_CODE = EQUIPMENT_TYPES.EQ_TYPE_CODE "
            StrSql &= "       AND THEATBOOKRESOURCESDETL.MH_CODE = ? "
            StrSql &= "       AND TB_SLNO = ? "

            objOleDbCommand.CommandText = StrSql
            ' The hospital code is bound first because MH_CODE comes before TB_SLNO in the WHERE
            ' clause, even though the signature lists it the other way round.
            objOleDbCommand.Parameters.AddWithValue("?", If(HoCode, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(TheatBookingSlNo, ""))

            Using dr As OleDbDataReader = objOleDbCommand.ExecuteReader
                DT.Load(dr)
            End Using

            Return DT
        Catch ex As Exception

            objApp.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns active nurses that have an email address, sorted by name and optionally narrowed by
    ''' a name fragment.
    ''' </summary>
    Public Function GetNurses(ByVal MH_Code As String, Optional _Filter As String = "") As DataTable
        Dim objApp As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim objdt As New DataTable
        Dim strSql As String = ""
        Dim StrFilter As String = ""
        Try
            objOleDbConnection.ConnectionString = objApp.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            ' NVL turns a null status into 'N', so only rows explicitly marked 'Y' qualify.
            strSql += "Select initcap(A.NR_NAME) NR_NAME, A.NRC_EMAIL NRC_EMAIL, initcap(A.NR_ID) NR_ID from nurse A where nvl(A.NR_STATUS,'N')='Y'  and A.NRC_EMAIL is not null "
            ' A filter that is empty or only whitespace adds no condition. A Nothing filter makes
            ' Trim throw, which ends in the Catch block and returns Nothing.
            If _Filter.Trim.Length > 0 Then
                strSql += " and  upper(A.NR_NAME) like '%' || ? || '%'"
                ' The placeholder is added only together with its condition, so the parameter
                ' count always matches the SQL. The value is uppercased here because the SQL
                ' uppercases only the column.
                objOleDbCommand.Parameters.AddWithValue("?", _Filter.Trim.ToUpper)
            End If
            strSql += "  ORDER BY A.NR_NAME"
            objOleDbCommand.CommandText = strSql
            Using dr As OleDbDataReader = objOleDbCommand.ExecuteReader
                objdt.Load(dr)
            End Using
            objOleDbConnection.Close()
            Return objdt

        Catch ex As Exception

            objApp.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the MULTIHOSPITAL row for one hospital code, holding its MHC_DEF_THOUCODE,
    ''' MHN_THEATEDITBLOCKDAYS and MHN_THEATQUERYBACKDAYS values. The table is empty if the code
    ''' does not exist.
    ''' </summary>
    Public Function DefaultOutlet(ByVal mhcode As String) As DataTable
        Dim objApp As New AppSettings
        Dim objOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim strSql As String = ""
        Dim dtTable As New DataTable
        Try
            objOleDbConnection.ConnectionString = objApp.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            strSql = "SELECT MHC_DEF_THOUCODE, MHN_THEATEDITBLOCKDAYS, MHN_THEATQUERYBACKDAYS FROM MULTIHOSPITAL WHERE MH_CODE=?"
            objOleDbCommand.CommandText = strSql
            ' The VB Trim function strips surrounding spaces and turns Nothing into an empty
            ' string instead of throwing.
            objOleDbCommand.Parameters.AddWithValue("?", Trim(mhcode))
            Using dr As OleDbDataReader = objOleDbCommand.ExecuteReader
                dtTable.Load(dr)
            End Using
            objOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception
            objApp.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the active outlets of type 'T' for a hospital, joined to their Nurseparam settings.
    ''' Each linked pharmacy and lab counter or outlet code is paired with its resolved name.
    ''' </summary>
    Public Function GetOutletWiseDetails(Optional ByVal MHCode As String = "") As DataTable
        Dim objApp As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim objdt As New DataTable
        Dim strSql As String = ""
        Try
            objOleDbConnection.ConnectionString = objApp.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' DISTINCT collapses rows that come out identical when one outlet has duplicate
            ' Nurseparam entries.
            strSql = "SELECT distinct N.NS_KEY, O.OU_CODE, "
            strSql &= "O.OUC_DESC, "
            strSql &= "N.CN_PHCODE PharmacyCounterCode, "
            ' Each name comes from a scalar subquery. A code with no match gives a null name, and
            ' a code matching more than one row makes Oracle raise an error for the whole query.
            strSql &= "(SELECT PCC_DESC "
            strSql &= "FROM PHCOUNTER "
            strSql &= "WHERE PC_CNTRCODE = N.CN_PHCODE) "
            strSql &= "PharmacyCounterName, "
            strSql &= "N.OU_PHCODE PharmacyOutletCode, "
            strSql &= "(SELECT PHC_NAME "
            strSql &= "FROM pharmacy "
            strSql &= "WHERE PH_CODE =N.OU_PHCODE) "
            strSql &= "PharmacyOutletName, "
            strSql &= "N.CN_LABCODE LabCounterCode, "
            strSql &= "(SELECT CNC_DESC "
            strSql &= "FROM BLCOUNTER "
            strSql &= "WHERE CN_CODE = N.CN_LABCODE) "
            strSql &= "LabCounterName, "
            strSql &= "N.OU_LABCODE LabOutletCode, "
            strSql &= "(SELECT OUC_DESC "
            strSql &= "FROM outlet "
            strSql &= "WHERE OU_CODE = N.OU_LABCODE) "
            strSql &= "LabOutletName, "
            strSql &= "N.TC_NEEDTHRATE, "
            strSql &= "N.NSN_IDLETIME "
            strSql &= "FROM outlet O, Nurseparam N "
            ' Only outlets with type 'T' and status 'Y' that also have a Nurseparam row sharing
            ' their OU_CODE are returned.
            strSql &= "WHERE     O.OUC_TYPE = 'T' "
            strSql &= "AND O.OUC_STATUS = 'Y' "
            strSql &= "AND O.OU_CODE = N.OU_CODE "
            strSql &= "AND O.OUC_MHCODE = ? "
            objOleDbCommand.CommandText = strSql
            objOleDbCommand.Parameters.AddWithValue("?", Trim(MHCode))

            Using dr As OleDbDataReader = objOleDbCommand.ExecuteReader
                objdt.Load(dr)
            End Using
            objOleDbConnection.Close()
            Return objdt
        Catch ex As Exception

            objApp.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            ' Close on a connection that is already closed does nothing, so this is harmless after
            ' the Close in the Try. Setting objApp to Nothing only clears the local variable.
            objOleDbConnection.Close()
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
            objApp = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the code and name of active pharmacies ('Y' status) for one hospital code. With the
    ''' default argument, the trimmed empty string is what gets bound.
    ''' </summary>
    Public Function GetPharmacies(Optional ByVal MHCode As String = "") As DataTable
        Dim objApp As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim objdt As New DataTable
        Dim strSql As String = ""
        Try
            objOleDbConnection.ConnectionString = objApp.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            strSql = "select P.PH_CODE, P.PHC_NAME from pharmacy P where P.PHC_STATUS='Y' and P.PRC_MHCODE = ?"
            objOleDbCommand.CommandText = strSql
            objOleDbCommand.Parameters.AddWithValue("?", Trim(MHCode))
            Using dr As OleDbDataReader = objOleDbCommand.ExecuteReader
                objdt.Load(dr)
            End Using
            objOleDbConnection.Close()
            Return objdt
        Catch ex As Exception

            objApp.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            objOleDbConnection.Close()
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
            objApp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the code and description of active bill counters for one hospital. Each lookup table
    ''' in these methods keys the hospital on its own column name, here MH_CODE.
    ''' </summary>
    Public Function GetBillCounters(Optional ByVal MHCode As String = "") As DataTable
        Dim objApp As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim objdt As New DataTable
        Dim strSql As String = ""
        Try
            objOleDbConnection.ConnectionString = objApp.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            strSql = "select BILLCOUNTER.BC_CODE, BILLCOUNTER.BCC_DESC from billcounter where  BILLCOUNTER.BCC_STATUS='Y' and BILLCOUNTER.MH_CODE = ?"

            objOleDbCommand.CommandText = strSql
            objOleDbCommand.Parameters.AddWithValue("?", Trim(MHCode))
            Using dr As OleDbDataReader = objOleDbCommand.ExecuteReader
                objdt.Load(dr)
            End Using
            objOleDbConnection.Close()
            Return objdt
        Catch ex As Exception

            objApp.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            objOleDbConnection.Close()
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
            objApp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns active pharmacy counters for one hospital, matched on PCC_MHCODE, with descriptions
    ''' passed through INITCAP.
    ''' </summary>
    Public Function GetPHCounters(Optional ByVal MHCode As String = "") As DataTable
        Dim objApp As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim objdt As New DataTable
        Dim strSql As String = ""
        Try
            objOleDbConnection.ConnectionString = objApp.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            ' PC_CNTRCODE is aliased to phCode, so callers read the code under that column name
            ' rather than the table's own.
            strSql = "select phcounter.PC_CNTRCODE phCode, initcap(phcounter.PCC_DESC) PCC_DESC from phcounter where  phcounter.PCC_STATUS='Y' and phcounter.PCC_MHCODE = ?"

            objOleDbCommand.CommandText = strSql
            objOleDbCommand.Parameters.AddWithValue("?", Trim(MHCode))
            Using dr As OleDbDataReader = objOleDbCommand.ExecuteReader
                objdt.Load(dr)
            End Using
            objOleDbConnection.Close()
            Return objdt
        Catch ex As Exception

            objApp.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            objOleDbConnection.Close()
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
            objApp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns active lab billing counters from BLCOUNTER for one hospital, matched on BCC_MHCODE,
    ''' with INITCAP applied to the description.
    ''' </summary>
    Public Function GetBLCounters(Optional ByVal MHCode As String = "") As DataTable
        Dim objApp As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim objdt As New DataTable
        Dim strSql As String = ""
        Try
            objOleDbConnection.ConnectionString = objApp.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            strSql = "select blcounter.CN_CODE,initcap(blcounter.CNC_DESC) CNC_DESC from blcounter where  blcounter.CNC_STATUS='Y' and blcounter.BCC_MHCODE = ?"

            objOleDbCommand.CommandText = strSql
            objOleDbCommand.Parameters.AddWithValue("?", Trim(MHCode))
            Using dr As OleDbDataReader = objOleDbCommand.ExecuteReader
                objdt.Load(dr)
            End Using
            objOleDbConnection.Close()
            Return objdt
        Catch ex As Exception

            objApp.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            objOleDbConnection.Close()
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
            objApp = Nothing
        End Try
    End Function

End Class
