' Provides Oracle data access over OleDb for the indent module: deciding whether a department
' consumption may still be changed, listing medicines with their lookup descriptions, reading any
' table, and listing active hospitals. Each method opens its own connection from AppSettings and
' builds SQL with positional "?" parameters, so parameters must be added in the same order as
' their placeholders. Outlet and hospital codes come from the web Session, so these calls need a
' live HTTP request. On any exception the error and request URL are logged through SaveTextToFile
' and Nothing is returned instead of a result.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.IO
Imports System.Web
Partial Public Class IndentDAL
    ''' <summary>
    ''' Returns a status string: "CANCELD" if the consumption master is cancelled, "MARK" if any
    ''' detail line is marked, "OPEN" if the outlet has no row or no process date, and otherwise
    ''' "DO" or "CANNOT" by comparing the outlet's process date with the consumption date. It
    ''' returns Nothing after logging a failure.
    ''' </summary>
    Public Function CheckingConsumptionStatus(ByVal decSlno As String)
        Dim bIsReqQty As Boolean
        Dim sSQL As String = ""
        Dim dtStatus As New DataTable
        Dim dtOpendate As New DataTable
        Dim oAppSett As New AppSettings
        Dim oOledbConnection As New OleDbConnection
        Dim oOleCommand As New OleDbCommand

        Try
            oOledbConnection.ConnectionString = oAppSett.GetConnectionString()
            oOledbConnection.Open()
            oOleCommand.Connection = oOledbConnection
            ' When the hospital is a central one, both consumption queries are also restricted to
            ' the Session's HoCode.
            bIsReqQty = GetHospitalSettings().CentralHospital

            sSQL = "select NVL( DEC_CANCEL,'N') STATUS , trunc(ded_date)  reqDate  from  DEPTCONSUMPTIONMAST " _
                   & "where DEC_SLNO=? "
            ' One command object serves all three queries, so its parameters are cleared before
            ' each one is rebuilt.
            oOleCommand.Parameters.Clear()
            oOleCommand.Parameters.AddWithValue("@DecSlno", If(decSlno, ""))
            If bIsReqQty = True Then
                sSQL = sSQL + "and DEC_MHCODE=?  "
                oOleCommand.Parameters.AddWithValue("@HoCode", Convert.ToString(HttpContext.Current.Session("HoCode")))
            End If
            sSQL = sSQL + "   and ou_code =?"
            oOleCommand.Parameters.AddWithValue("@OuCode", Convert.ToString(HttpContext.Current.Session("IndentOutletCode")))
            oOleCommand.CommandText = sSQL
            Using dr As OleDbDataReader = oOleCommand.ExecuteReader
                dtStatus.Load(dr)
            End Using

            ' A consumption with no detail lines is compared by the master's own date below.
            Dim masterDate As Object = dtStatus.Rows(0)("reqDate")
            ' A null DEC_CANCEL counts as 'N', so only an explicit non-'N' value means cancelled.
            If dtStatus.Rows(0)("STATUS") <> "N" Then
                Return "CANCELD"
            Else
                ' Clearing drops the master row so that Rows(0) after the next Load is the detail
                ' summary.
                dtStatus.Clear()
            End If

            ' With no GROUP BY the aggregates always give one row; if there are no detail lines
            ' both columns are null. Since 'Y' sorts after 'N', MAX makes Dcc_Mark 'Y' as soon as
            ' one line is marked.
            sSQL = "Select Max(Nvl(Dcc_Mark,'N')) Dcc_Mark,Max(Trunc(Ded_Date)) reqDate From Deptconsumptiondetl " _
                   & "Where Dec_Slno = ? "
            oOleCommand.Parameters.Clear()
            oOleCommand.Parameters.AddWithValue("@DecSlno", If(decSlno, ""))
            If bIsReqQty = True Then
                sSQL = sSQL + "And Dtc_Mhcode = ?  "
                oOleCommand.Parameters.AddWithValue("@HoCode", Convert.ToString(HttpContext.Current.Session("HoCode")))
            End If
            sSQL = sSQL + "And Ou_Code = ?"
            oOleCommand.Parameters.AddWithValue("@OuCode", Convert.ToString(HttpContext.Current.Session("IndentOutletCode")))
            oOleCommand.CommandText = sSQL
            Using dr As OleDbDataReader = oOleCommand.ExecuteReader
                dtStatus.Load(dr)
            End Using
            ' A null mark converts to "", which falls through rather than returning "MARK".
            If Convert.ToString(dtStatus.Rows(0)("Dcc_Mark")) = "Y" Then
                Return "MARK"
            End If

            sSQL = "select trunc(OUD_OPENDATE) OPENDATE, "
            ' The process date is the OUD_STEDIT date when it is set, otherwise the outlet's
            ' opening date.
            sSQL = sSQL + "trunc(NVL(OUD_STEDIT,OUD_OPENDATE)) as  PROCESSDATE  "
            sSQL = sSQL + " FROM OUTLET"
            sSQL = sSQL + " WHERE OU_CODE = ? "
            oOleCommand.Parameters.Clear()
            oOleCommand.Parameters.AddWithValue("@OuCode", Convert.ToString(HttpContext.Current.Session("IndentOutletCode")))
            oOleCommand.CommandText = sSQL
            Using dr As OleDbDataReader = oOleCommand.ExecuteReader
                dtOpendate.Load(dr)
            End Using

            If dtOpendate.Rows.Count > 0 Then
                If IsDBNull(dtOpendate.Rows(0)("PROCESSDATE")) = False Then
                    ' The comparison is strict: process date 10th against consumption date 12th
                    ' gives "DO", but equal dates give "CANNOT".
                    If dtOpendate.Rows(0)("PROCESSDATE") < If(IsDBNull(dtStatus.Rows(0)("reqDate")), masterDate, dtStatus.Rows(0)("reqDate")) Then
                        Return "DO"
                    Else
                        Return "CANNOT"
                    End If

                Else
                    Return "OPEN"
                End If
            Else
                Return "OPEN"
            End If


        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleCommand.Dispose()
            oOledbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns every medicine with its group, category, tax, unit, type, subgroups, generic
    ''' combination and manufacturer codes and descriptions, sorted by description. Group and
    ''' category are inner joins, so an item without either is left out. The other lookups are outer
    ''' joins, so their columns are simply null when missing.
    ''' </summary>
    Public Function GetMedicineList(ByVal _filter As String, Optional ByVal OuCode As String = "") As DataTable
        Dim appset As New AppSettings
        Dim oOledbConnection As New OleDbConnection
        Dim oOleCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim dtTable As New DataTable

        Try
            oOledbConnection.ConnectionString = appset.GetConnectionString()
            oOledbConnection.Open()
            oOleCommand.Connection = oOledbConnection

            sSql = " SELECT "
            sSql = sSql + " MEDDESC.IT_CODE,INITCAP(ITC_DESC) ITC_DESC,ITC_ALIAS,"
            sSql = sSql + " MEDGROUP.MG_CODE,INITCAP(MGC_DESC) MGC_DESC,MGC_ALIAS,"
            sSql = sSql + " MEDCATEGORY.MC_CODE,INITCAP(MCC_DESC) MCC_DESC,MCC_ALIAS,"
            sSql = sSql + " TAX.TX_CODE,INITCAP(TXC_DESC) TXC_DESC,TXC_ALIAS,"
            sSql = sSql + " UOM.UN_CODE,INITCAP(UNC_DESC) UNC_DESC,UNC_ALIAS,"
            sSql = sSql + " MEDTYPE.MT_CODE,INITCAP(MTC_DESC) MTC_DESC,MTC_ALIAS,"
            sSql = sSql + " SUBMEDCATEGORY.SC_CODE,INITCAP(SCC_DESC) SCC_DESC,SCC_ALIAS,"
            sSql = sSql + " SUBMEDGROUP.SG_CODE,INITCAP(SGC_DESC) SGC_DESC,SGC_ALIAS,"
            sSql = sSql + " MEDGENCOMB.CM_CODE,INITCAP(CMC_DESC) CMC_DESC,CMC_ALIAS,"
            sSql = sSql + " MEDMANUF.MF_CODE,INITCAP(MFC_DESC) MFC_DESC,MFC_ALIAS,"
            ' NVL supplies defaults, so flags read 'N' (MCC_BATCHRQD 'Y') and pack and strip read
            ' 1 when unset.
            sSql = sSql + " NVL(ITC_BREAKABLE,'N') ITC_BREAKABLE,NVL(ITN_BREAKQTY,0) ITN_BREAKQTY,"
            sSql = sSql + " NVL(ITC_CSSDITEM,'N') ITC_CSSDITEM,NVL(ITC_ASSESTITEM,'N') ITC_ASSESTITEM, "
            sSql = sSql + " NVL(ITN_PACK,1) ITN_PACK,NVL(ITN_STRIP,1) ITN_STRIP, "
            sSql = sSql + " NVL(ITC_MRPTYPE,'N') ITC_MRPTYPE,NVL(ITC_PURTYPE,'N') ITC_PURTYPE, "
            sSql = sSql + " NVL(ITC_FRETYPE,'N') ITC_FRETYPE,NVL(ITC_MEDICINE,'N') ITC_MEDICINE, "
            sSql = sSql + " NVL(ITC_CONSUMABLE,'N') ITC_CONSUMABLE,NVL(MCC_BATCHRQD,'Y') MCC_BATCHRQD "
            sSql = sSql + " FROM MEDGROUP,MEDCATEGORY,MEDDESC,TAX,UOM,MEDTYPE,"
            sSql = sSql + " SUBMEDCATEGORY,SUBMEDGROUP,MEDGENCOMB,MEDMANUF "
            sSql = sSql + " WHERE MEDDESC.MG_CODE=MEDGROUP.MG_CODE "
            sSql = sSql + " AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE "
            sSql = sSql + " AND MEDDESC.TX_CODE=TAX.TX_CODE(+) "
            sSql = sSql + " AND MEDDESC.UN_CODE=UOM.UN_CODE(+) "
            sSql = sSql + " AND MEDDESC.MT_CODE=MEDTYPE.MT_CODE(+) "
            sSql = sSql + " AND MEDDESC.SC_CODE=SUBMEDCATEGORY.SC_CODE(+) "
            sSql = sSql + " AND MEDDESC.SG_CODE=SUBMEDGROUP.SG_CODE(+) "
            sSql = sSql + " AND MEDDESC.CM_CODE=MEDGENCOMB.CM_CODE(+) "
            sSql = sSql + " AND MEDDESC.MF_CODE=MEDMANUF.MF_CODE(+) "

            ' A non-empty OuCode keeps only items listed in PHAMEDDETL for that outlet; this "?"
            ' is the query's only parameter.
            If OuCode.Length > 0 Then
                sSql = sSql & " AND MEDDESC.IT_CODE IN ( SELECT IT_CODE FROM PHAMEDDETL WHERE OU_CODE=?) "
                oOleCommand.Parameters.AddWithValue("@OuCode", OuCode)
            End If

            ' The filter is appended as raw SQL after the join conditions, so it must start with
            ' its own " AND ..." clause. A Nothing filter fails at .Length and ends in the catch,
            ' which returns Nothing.
            If _filter.Length > 0 Then
                sSql = sSql + _filter
            End If

            sSql = sSql + " ORDER BY INITCAP(ITC_DESC) "
            oOleCommand.CommandText = sSql

            Using dr As OleDbDataReader = oOleCommand.ExecuteReader
                dtTable.Load(dr)
            End Using
            Return dtTable

        Catch ex As Exception
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleCommand.Dispose()
            oOledbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Runs SELECT * on the named table and returns all columns it has. The filter and order text
    ''' are inserted verbatim after WHERE and ORDER BY, so they must be complete SQL fragments
    ''' without those keywords. No parameters are used, so any value in the filter has to be written
    ''' into it as a literal.
    ''' </summary>
    Public Function GetTableData(ByVal sTable As String, Optional ByVal sFilter As String = "", Optional ByVal sOrder As String = "") As DataTable
        Dim appset As New AppSettings
        Dim oOledbConnection As New OleDbConnection
        Dim oOleCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim dtTable As New DataTable

        Try

            oOledbConnection.ConnectionString = appset.GetConnectionString()
            oOledbConnection.Open()
            oOleCommand.Connection = oOledbConnection

            sSql = sSql + " SELECT * FROM " & sTable & " "
            If sFilter.Length > 0 Then
                sSql = sSql + " WHERE " & sFilter
            End If
            If sOrder.Length > 0 Then
                sSql = sSql + " ORDER BY  " & sOrder
            End If

            oOleCommand.CommandText = sSql
            Using dr As OleDbDataReader = oOleCommand.ExecuteReader
                dtTable.Load(dr)
            End Using
            Return dtTable

        Catch ex As Exception
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleCommand.Dispose()
            oOledbConnection.Dispose()
        End Try

    End Function

#Region " Authentication "

    ''' <summary>
    ''' Lists active hospitals (MHC_STATUS='Y') sorted by upper-cased description, and only when the
    ''' current hospital is a central one. Otherwise no SQL is built and an empty DataTable without
    ''' columns is returned.
    ''' </summary>
    Public Function GetMultiHospitalSettings(Optional ByVal sWord As String = "", Optional ByVal sMHCode As String = "", Optional ByVal sFilter As String = "") As DataTable
        Dim oAppSett As New AppSettings
        Dim oOledbConnection As New OleDbConnection
        Dim oOleCommand As New OleDbCommand
        Dim sSql, sCentralHospitals As String
        Dim dtTable As New DataTable
        sSql = "" : sCentralHospitals = ""
        Try
            oOledbConnection.ConnectionString = oAppSett.GetConnectionString()
            oOledbConnection.Open()
            ' Stores the clinical user in the class-level sClinicalUser as a side effect, even
            ' when no query ends up running.
            sClinicalUser = oAppSett.GetClinicalUser()
            oOleCommand.Connection = oOledbConnection
            If GetHospitalSettings.CentralHospital Then
                sSql = " SELECT MH_CODE,UPPER(MHC_DESC) MHC_DESC,MHC_ALIAS,NVL(MHC_CENTRALSTORECLINIC,'N')  MHC_CENTRALSTORECLINIC,MHD_INDAUTOCONSDATE  "
                sSql = sSql + " FROM MULTIHOSPITAL WHERE MHC_STATUS='Y'  "
                ' The search word is upper-cased and matched as a substring of code, alias and
                ' description; each of the three "?" needs its own copy of the value, in that
                ' order.
                If sWord.Trim.Length > 0 Then
                    sSql = sSql + " AND (UPPER(MH_CODE) LIKE '%' || ? || '%' OR UPPER(MHC_ALIAS) LIKE '%' || ? || '%' OR UPPER(MHC_DESC) LIKE '%' || ? || '%') "
                    oOleCommand.Parameters.AddWithValue("@Word1", sWord.ToUpper())
                    oOleCommand.Parameters.AddWithValue("@Word2", sWord.ToUpper())
                    oOleCommand.Parameters.AddWithValue("@Word3", sWord.ToUpper())
                End If
                ' The code match is an exact comparison after upper-casing both sides, and it can
                ' be combined with the word search.
                If sMHCode.Trim.Length > 0 Then
                    sSql = sSql + " AND UPPER(MH_CODE)=? "
                    oOleCommand.Parameters.AddWithValue("@MHCode", sMHCode.ToUpper())
                End If
                ' Like the other filters here, sFilter is raw SQL placed before ORDER BY and must
                ' begin with AND.
                If sFilter.Trim.Length > 0 Then
                    sSql = sSql + sFilter
                End If
                sSql = sSql + "ORDER BY MHC_DESC "
            End If

            If sSql.Length > 0 Then
                oOleCommand.CommandText = sSql
                Using dr As OleDbDataReader = oOleCommand.ExecuteReader
                    dtTable.Load(dr)
                End Using
            End If
            ' The explicit Close happens only on success; Dispose in Finally still releases the
            ' connection on the error path.
            oOledbConnection.Close()
            Return dtTable
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleCommand.Dispose()
            oOledbConnection.Dispose()
        End Try

    End Function

#End Region

End Class
