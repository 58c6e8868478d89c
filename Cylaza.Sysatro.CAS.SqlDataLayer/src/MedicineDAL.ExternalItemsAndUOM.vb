' Queries an Oracle medicine catalogue (EXTMEDICINE) together with its route, unit-of-measure and
' dosage lookups, and returns each result as a DataTable for the caller to bind. Each public
' function follows the same sequence: open a connection, read the clinical-user prefix into the
' class field sClinicalUser, build an Oracle SQL string by concatenation from the optional
' filters, load it through a data reader, then close. The item queries run in three shapes: a
' distinct generic-name list, a doctor or department favourites list joined through an outer join,
' or a plain catalogue search. The item searches in the second and third shapes are capped at 50
' rows. On any exception the functions log the message with the current request URL and return
' Nothing instead of a table, so callers must test for Nothing as well as for zero rows.
Imports System.Data.OleDb
Imports System.Data.OracleClient

Imports Cylaza.Sysatro.CAS.Core

Partial Public Class MedicineDAL

#Region "Get Medicine Items"
    ''' <summary>
    ''' Picks one of three queries from Mode and DoCode: "GENERIC" gives distinct generic names, a
    ''' non-empty DoCode gives items joined to that doctor's DRMEDICINE settings, and anything else
    ''' gives a plain catalogue search. OraConn = "Y" sends the query through the Oracle client
    ''' provider and any other value uses OLE DB. Both providers' objects are created on every call
    ''' so that the Finally block can dispose all four without tracking which one was used.
    ''' </summary>
    Public Function GetExternalMedicineItems(ByVal Mode As String, Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal ConsultType As String = "O", Optional ByVal sFilter As String = "", Optional ByVal bAnyWhereSearch As Boolean = True, Optional ByVal AllergyDisplay As Boolean = True, Optional ByVal pt_no As String = "", Optional ByVal GenericCode As String = "", Optional ByVal OraConn As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleConn As New OleDb.OleDbConnection
        Dim objOleCmd As New OleDb.OleDbCommand
        Dim objOracleConn As New OracleClient.OracleConnection
        Dim objOrCmd As New OracleClient.OracleCommand

        Dim oResponseData As New DataTable
        Dim sSQL As String = ""
        Dim sErrorMessage As String = ""
        Try
            ' The two providers read different connection strings from AppSettings, so the same
            ' SQL runs against whichever database GetConnectionStringForFunc or
            ' GetConnectionString points to.
            If OraConn = "Y" Then
                objOracleConn.ConnectionString = objAppSettings.GetConnectionStringForFunc
                objOracleConn.Open()
                objOrCmd.Connection = objOracleConn
            Else
                objOleConn.ConnectionString = objAppSettings.GetConnectionString
                objOleConn.Open()
                objOleCmd.Connection = objOleConn
            End If
            ' sClinicalUser is concatenated directly in front of the patientallergies and
            ' DOSAGEMAST table names below, so it must be set before any SQL is built. Because it
            ' is a class field, every call overwrites it.
            sClinicalUser = objAppSettings.GetClinicalUser()
            ' The GENERIC branch returns one row per generic code and description pair, with no
            ' 50-row cap, sorted by description.
            If (Mode = "GENERIC") Then
                sSQL = " SELECT distinct A.EMC_GEN_CODE,A.EMC_GENERIC_DESC GenericName "
                sSQL = sSQL & " FROM EXTMEDICINE A,DRMEDICINE C "
                sSQL = sSQL & " WHERE A.EMC_ACTIVE = 'Y'"
                ' The (+) markers make this an Oracle outer join, so medicines with no DRMEDICINE
                ' row are kept with null C columns. The later conditions on C also carry (+) so
                ' they restrict the join rather than the result.
                sSQL = sSQL & " AND A.EMN_CODE = C.EMN_CODE(+) "
                If bFavourites = True Then
                    ' Requiring decode(C.EMN_CODE,...)='Y' drops the rows the outer join kept
                    ' without a match, which leaves only medicines present in DRMEDICINE for this
                    ' DoCode and consult type.
                    sSQL = sSQL & " and  decode( C.EMN_CODE,null,'N','Y')='Y'"
                    sSQL = sSQL & " AND C.DO_CODE(+)='" & Replace(DoCode, "'", "''") & "'"
                End If
                ' An empty ConsultType adds no consult-type condition, so favourites of every
                ' consult type can match.
                If ConsultType <> "" Then
                    sSQL = sSQL & " and C.CONSULT_TYPE(+)='" & Replace(ConsultType, "'", "''") & "'"
                End If
                If (sFilter.Length > 0) Then
                    If bAnyWhereSearch = True Then
                        ' Each space in the filter becomes a separate AND LIKE term, so the words
                        ' may appear in any order. For example "PARA 500" becomes like '%PARA%'
                        ' and ... like '%500%'. Doubling single quotes keeps the filter text
                        ' inside the SQL literal.
                        sSQL = sSQL & " and   upper(A.EMC_GENERIC_DESC) like '%" & Replace(sFilter.ToUpper(), "'", "''").Replace(" ", "%' and upper(A.EMC_GENERIC_DESC) like '%") & "%' "
                    Else
                        ' Prefix mode keeps the whole filter, spaces included, as one leading
                        ' match. For example "PARA 5" matches only descriptions that start with
                        ' "PARA 5".
                        sSQL = sSQL & " and   upper(A.EMC_GENERIC_DESC) like '" & Replace(sFilter.ToUpper(), "'", "''") & "%'"
                    End If
                End If
                If AllergyDisplay = False Then
                    ' Excludes medicines recorded against this patient in the allergy table.
                    ' nvl(...,0) matters because NOT IN against a list containing NULL yields no
                    ' rows at all, which would empty the result.
                    sSQL = sSQL & " AND A.EMN_CODE not in (select  nvl(EmN_code,0) from " & sClinicalUser & "patientallergies where pt_no='" & Replace(pt_no, "'", "''") & "') "
                End If
                sSQL = sSQL & " ORDER BY A.EMC_GENERIC_DESC "
            ElseIf (DoCode.Length > 0) Then
                ' SLNO is a running serial number over the result rows. CONSULT_TYPE comes from
                ' the favourites row and is null for non-favourites.
                sSQL = "   Select ROW_NUMBER () OVER (ORDER BY 2) SLNO,C.CONSULT_TYPE,"
                sSQL = sSQL & "          A.EMN_CODE ItemCode, A.EMC_GENERIC_DESC GenericName, A.EMC_GEN_CODE, "
                ' ItemName appends the packing size only when present. For example "Paracetamol"
                ' with packing "10s" gives "Paracetamol - 10s", and a null packing leaves
                ' "Paracetamol".
                sSQL = sSQL & "          A.EMC_MED_DESC || DECODE (A.EMC_PACKINGSIZE, NULL, '', ' - ' || A.EMC_PACKINGSIZE)  ItemName,"
                sSQL = sSQL & "          decode( C.EMN_CODE,null,'N','Y') Favourites,  "
                sSQL = sSQL & "          A.EMC_STRENGTH  Strength, A.EMC_DRG_CODE DrugCode, "
                sSQL = sSQL & "          D.DSC_ALIAS FREQUENCY, "
                sSQL = sSQL & "          D.DS_CODE FREQUENCYCODE, "
                sSQL = sSQL & "          C.PERIOD_TYPE PERIODTYPE, "
                sSQL = sSQL & "          C.PERIOD PERIOD, '' MRP, "
                sSQL = sSQL & "          initcap(C.REMARKS) REMARKS, "
                ' UOMCode and UOM prefer the unit saved on the doctor's favourite (UOMFAV) and
                ' fall back to the medicine's default unit (F) when the favourite has none or
                ' there is no favourite row.
                sSQL = sSQL & "          C.DOSAGEQTY DOSAGE, E.MR_DESC Route, E.MR_CODE RouteCode, decode(UOMFAV.UN_CODE,NULL,A.UN_CODE,UOMFAV.UN_CODE) UOMCode, decode(UOMFAV.UNC_ALIAS,NULL,F.UNC_ALIAS,UOMFAV.UNC_ALIAS) UOM, decode(A.EMC_DRG_CODE,null,'N','Y') InDrugList "
                sSQL = sSQL & "          from  EXTMEDICINE A,drmedicine C, " & sClinicalUser & "DOSAGEMAST D, medroute E, UOM F,UOM UOMFAV    "
                sSQL = sSQL & "          Where A.EMN_CODE=C.EMN_CODE(+) "
                ' This join condition carries (+), so it limits which DRMEDICINE rows attach to
                ' DoCode. It does not remove medicines lacking such a row unless bFavourites is
                ' also set.
                sSQL = sSQL & "          AND C.DO_CODE(+)='" & Replace(DoCode, "'", "''") & "'"
                sSQL = sSQL & "         AND C.UN_CODE = UOMFAV.UN_CODE(+)  "
                sSQL = sSQL & "          AND A.EMC_ACTIVE='Y'  "
                If ConsultType <> "" Then
                    sSQL = sSQL & "          and C.CONSULT_TYPE(+)='" & Replace(ConsultType, "'", "''") & "'"
                End If
                sSQL = sSQL & "         AND C.DS_CODE= D.DS_CODE(+) "

                If (bFavourites = True) Then
                    sSQL = sSQL & "       and  decode( C.EMN_CODE,null,'N','Y')='Y'"
                End If

                ' GenericCode narrows the list to one generic, as used after a GENERIC-mode pick.
                ' It is applied only in this branch and the plain search branch.
                If GenericCode <> "" Then
                    sSQL = sSQL & "      AND A.EMC_GEN_CODE = '" & Replace(GenericCode, "'", "''") & "' "
                End If

                If (sFilter.Length > 0) Then
                    If bAnyWhereSearch = True Then
                        ' The searched text is drug code, description, packing size and
                        ' manufacturer joined with " - ", so a word can match any of them. For
                        ' example code D12, "Paracetamol", no packing and manufacturer M1 gives
                        ' "D12 - PARACETAMOL - M1".
                        sSQL = sSQL & "       and   upper(decode(A.EMC_DRG_CODE,null,'',A.EMC_DRG_CODE || ' - ') ||  A.EMC_MED_DESC ||  decode(A.EMC_PACKINGSIZE,null,'',' - ' ||A.EMC_PACKINGSIZE) || decode(A.EMC_MANUFACTURER,null,'',' - ' || A.EMC_MANUFACTURER)) like '%" & Replace(sFilter.ToUpper(), "'", "''").Replace(" ", "%' and upper(decode(A.EMC_DRG_CODE,null,'',A.EMC_DRG_CODE || ' - ') ||  A.EMC_MED_DESC ||  decode(A.EMC_PACKINGSIZE,null,'',' - ' ||A.EMC_PACKINGSIZE) || decode(A.EMC_MANUFACTURER,null,'',' - ' || A.EMC_MANUFACTURER)) like '%") & "%' "
                    Else
                        sSQL = sSQL & "       and   upper(decode(A.EMC_DRG_CODE,null,'',A.EMC_DRG_CODE || ' - ') ||  A.EMC_MED_DESC ||  decode(A.EMC_PACKINGSIZE,null,'',' - ' ||A.EMC_PACKINGSIZE) || decode(A.EMC_MANUFACTURER,null,'',' - ' || A.EMC_MANUFACTURER)) like '" & Replace(sFilter.ToUpper(), "'", "''") & "%'"
                    End If
                End If
                If AllergyDisplay = False Then
                    sSQL = sSQL & " AND A.EMN_CODE not in (select nvl(EmN_code,0) from " & sClinicalUser & "patientallergies where pt_no='" & Replace(pt_no, "'", "''") & "') "
                End If
                sSQL = sSQL & "    AND A.MR_CODE=  E.MR_CODE(+) "
                sSQL = sSQL & "         AND A.UN_CODE=F.UN_CODE(+)  "
                ' Rows sort by the favourite's DR_RANK, with unranked or non-favourite rows
                ' treated as rank 0, then by description. A rank-0 or missing row therefore comes
                ' before rank 1.
                sSQL = sSQL & "          order by nvl(C.DR_RANK,0), A.EMC_MED_DESC "
                ' Oracle assigns ROWNUM before an ORDER BY in the same query block, so the ordered
                ' query is wrapped first to make the 50-row cap keep the first 50 sorted rows.
                sSQL = "SELECT * FROM (" & sSQL & ") WHERE ROWNUM <= 50"
            Else
                ' The plain catalogue search has no favourites table. It returns the same column
                ' names as the DoCode branch, with frequency, period, MRP, dosage and remarks as
                ' empty literals and PERIODTYPE fixed to 'D', so callers can read either shape
                ' alike.
                sSQL = " Select A.EMN_CODE ItemCode, A.EMC_MED_DESC || DECODE (A.EMC_PACKINGSIZE, NULL, '', ' - ' || A.EMC_PACKINGSIZE)  ItemName, A.EMC_GENERIC_DESC GenericName, A.EMC_STRENGTH Strength, A.UN_CODE UOMCode, A.MR_CODE RouteCode, decode(A.EMC_DRG_CODE,null,'N','Y') InDrugList, A.EMC_GEN_CODE , "
                sSQL = sSQL & "B.MR_DESC Route, C.UNC_ALIAS UOM,'' FREQUENCYCODE,'' FREQUENCY,'D' PERIODTYPE,'' PERIOD,'' MRP,'' DOSAGE,'' REMARKS "
                sSQL = sSQL & "from EXTMEDICINE A, Medroute B,Uom C where A.EMC_ACTIVE='Y' "
                sSQL = sSQL & "and A.MR_CODE=B.MR_CODE(+) "
                sSQL = sSQL & "and A.UN_CODE=C.UN_CODE(+) "
                If (sFilter.Length > 0) Then
                    If bAnyWhereSearch = True Then
                        sSQL = sSQL & "       and   upper(decode(A.EMC_DRG_CODE,null,'',A.EMC_DRG_CODE || ' - ') ||  A.EMC_MED_DESC ||  decode(A.EMC_PACKINGSIZE,null,'',' - ' ||A.EMC_PACKINGSIZE) || decode(A.EMC_MANUFACTURER,null,'',' - ' || A.EMC_MANUFACTURER)) like '%" & Replace(sFilter.ToUpper(), "'", "''").Replace(" ", "%' and upper(decode(A.EMC_DRG_CODE,null,'',A.EMC_DRG_CODE || ' - ') ||  A.EMC_MED_DESC ||  decode(A.EMC_PACKINGSIZE,null,'',' - ' ||A.EMC_PACKINGSIZE) || decode(A.EMC_MANUFACTURER,null,'',' - ' || A.EMC_MANUFACTURER)) like '%") & "%' "
                    Else
                        sSQL = sSQL & "       and   upper(decode(A.EMC_DRG_CODE,null,'',A.EMC_DRG_CODE || ' - ') ||  A.EMC_MED_DESC ||  decode(A.EMC_PACKINGSIZE,null,'',' - ' ||A.EMC_PACKINGSIZE) || decode(A.EMC_MANUFACTURER,null,'',' - ' || A.EMC_MANUFACTURER)) like '" & Replace(sFilter.ToUpper(), "'", "''") & "%'"
                    End If
                End If
                If GenericCode <> "" Then
                    sSQL = sSQL & "      AND A.EMC_GEN_CODE = '" & Replace(GenericCode, "'", "''") & "' "
                End If
                If AllergyDisplay = False Then
                    sSQL = sSQL & " AND A.EMN_CODE not in (select  nvl(EmN_code,0) from " & sClinicalUser & "patientallergies where pt_no='" & Replace(pt_no, "'", "''") & "') "
                End If
                sSQL = sSQL & "order by A.EMC_MED_DESC "
                sSQL = "SELECT * FROM (" & sSQL & ") WHERE ROWNUM <= 50"
            End If

            ' Execution must use the same provider that was opened above, because the command
            ' objects of the other provider have no connection.
            If OraConn = "Y" Then
                objOrCmd.CommandText = sSQL
                Using objOrcRdr As OracleDataReader = objOrCmd.ExecuteReader
                    oResponseData.Load(objOrcRdr)
                End Using

                objOracleConn.Close()
            Else
                objOleCmd.CommandText = sSQL
                Using objOleRdr As OleDbDataReader = objOleCmd.ExecuteReader
                    oResponseData.Load(objOleRdr)
                End Using
                objOleConn.Close()
            End If
            Return oResponseData
        Catch Ex As Exception
            ' The log entry combines the class and method names, the exception message and
            ' HttpContext.Current.Request.RawUrl, so it relies on being called within a web
            ' request. The function then returns Nothing, not an empty table.
            objAppSettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), Ex, "", "")
            Return Nothing
        Finally
            ' The Finally block disposes every command and connection, including the unused
            ' provider's objects and those already closed, whether the query succeeded or failed.
            objOleCmd.Dispose()
            objOleConn.Dispose()
            objOrCmd.Dispose()
            objOracleConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Works like GetExternalMedicineItems but always uses OLE DB, and the non-GENERIC branch takes
    ''' the favourites from deptmedicine, matching DoCode against its DP_CODE. There are no
    ''' GenericCode or OraConn parameters.
    ''' </summary>
    Public Function GetExternalMedicineItemsDept(ByVal Mode As String, Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal ConsultType As String = "O", Optional ByVal sFilter As String = "", Optional ByVal bAnyWhereSearch As Boolean = True, Optional ByVal AllergyDisplay As Boolean = True, Optional ByVal pt_no As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleConn As New OleDb.OleDbConnection
        Dim objOleCmd As New OleDb.OleDbCommand
        Dim oResponseData As New DataTable
        Dim sSQL As String = ""
        Dim sErrorMessage As String = ""
        Try
            objOleConn.ConnectionString = objAppSettings.GetConnectionString
            objOleConn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()

            objOleCmd.Connection = objOleConn
            ' Unlike GetExternalMedicineItems, GENERIC mode here returns individual items, with
            ' ItemName built from drug code, description, packing and manufacturer. Its filter
            ' searches only EMC_MED_DESC, and the result is capped at 50 rows.
            If (Mode = "GENERIC") Then
                sSQL = " Select A.EMN_CODE ItemCode, decode(A.EMC_DRG_CODE,null,'',A.EMC_DRG_CODE || ' - ') ||  A.EMC_MED_DESC ||  decode(A.EMC_PACKINGSIZE,null,'',' - ' ||A.EMC_PACKINGSIZE) || decode(A.EMC_MANUFACTURER,null,'',' - ' || A.EMC_MANUFACTURER) ItemName, A.EMC_GENERIC_DESC GenericName, A.EMC_STRENGTH Strength, A.UN_CODE UOMCode, A.MR_CODE RouteCode, decode(A.EMC_DRG_CODE,null,'N','Y') InDrugList, A.EMC_GEN_CODE , "
                sSQL = sSQL & "B.MR_DESC Route, C.UNC_ALIAS UOM,'' FREQUENCYCODE,'' FREQUENCY,'D' PERIODTYPE,'' PERIOD,'' MRP,'' DOSAGE,'' REMARKS "
                sSQL = sSQL & "from EXTMEDICINE A, Medroute B,Uom C where A.EMC_ACTIVE='Y' "
                sSQL = sSQL & "and A.MR_CODE=B.MR_CODE(+) "
                sSQL = sSQL & "and A.UN_CODE=C.UN_CODE(+) "
                If (sFilter.Length > 0) Then
                    If bAnyWhereSearch = True Then
                        ' The words are split on spaces into separate LIKE terms, as in the other
                        ' searches, but only the description is searched. For example "AMOX 250"
                        ' needs both words in EMC_MED_DESC.
                        sSQL = sSQL & "       and   upper(A.EMC_MED_DESC) like '%" & Replace(sFilter.ToUpper(), "'", "''").Replace(" ", "%' and upper(A.EMC_MED_DESC) like '%") & "%' "
                    Else
                        sSQL = sSQL & "       and   upper(A.EMC_MED_DESC) like '" & Replace(sFilter.ToUpper(), "'", "''") & "%'"
                    End If
                End If
                If AllergyDisplay = False Then
                    sSQL = sSQL & " AND A.EMN_CODE not in (select  nvl(EmN_code,0) from " & sClinicalUser & "patientallergies where pt_no='" & Replace(pt_no, "'", "''") & "') "
                End If
                sSQL = sSQL & "order by A.EMC_MED_DESC "
                sSQL = "SELECT * FROM (" & sSQL & ") WHERE ROWNUM <= 50"
            Else
                If (DoCode.Length > 0) Then
                    ' The department table's DPC_CONSULTTYPE is renamed CONSULT_TYPE, so the
                    ' result columns match those from the doctor favourites query.
                    sSQL = "   Select ROW_NUMBER () OVER (ORDER BY 2) SLNO,C.DPC_CONSULTTYPE CONSULT_TYPE,"
                    sSQL = sSQL & "          A.EMN_CODE ItemCode, A.EMC_GENERIC_DESC GenericName, A.EMC_GEN_CODE, "
                    sSQL = sSQL & "          A.EMC_MED_DESC || DECODE (A.EMC_PACKINGSIZE, NULL, '', ' - ' || A.EMC_PACKINGSIZE)  ItemName,"
                    sSQL = sSQL & "          decode( C.EMN_CODE,null,'N','Y') Favourites,  "
                    sSQL = sSQL & "          A.EMC_STRENGTH  Strength, A.EMC_DRG_CODE DrugCode, "
                    sSQL = sSQL & "          D.DSC_ALIAS FREQUENCY, "
                    sSQL = sSQL & "          D.DS_CODE FREQUENCYCODE, "
                    sSQL = sSQL & "          C.PERIOD_TYPE PERIODTYPE, "
                    sSQL = sSQL & "          C.PERIOD PERIOD, '' MRP, "
                    sSQL = sSQL & "          initcap(C.REMARKS) REMARKS, "
                    sSQL = sSQL & "          C.DOSAGEQTY DOSAGE, E.MR_DESC Route, E.MR_CODE RouteCode, decode(UOMFAV.UN_CODE,NULL,A.UN_CODE,UOMFAV.UN_CODE) UOMCode, decode(UOMFAV.UNC_ALIAS,NULL,F.UNC_ALIAS,UOMFAV.UNC_ALIAS) UOM, decode(A.EMC_DRG_CODE,null,'N','Y') InDrugList "
                    sSQL = sSQL & "          from  EXTMEDICINE A,deptmedicine C, " & sClinicalUser & "DOSAGEMAST D, medroute E, UOM F,UOM UOMFAV    "
                    sSQL = sSQL & "          Where A.EMN_CODE=C.EMN_CODE(+) "
                    ' DoCode holds the department code in this function. The (+) keeps medicines
                    ' that have no deptmedicine row for it.
                    sSQL = sSQL & "          AND C.DP_CODE(+)='" & Replace(DoCode, "'", "''") & "'"
                    sSQL = sSQL & "         AND C.UN_CODE = UOMFAV.UN_CODE(+)  "
                    sSQL = sSQL & "          AND A.EMC_ACTIVE='Y'  "
                    ' The consult-type condition is appended even when ConsultType is empty,
                    ' unlike the doctor version, which skips it for an empty value.
                    sSQL = sSQL & "          and C.DPC_CONSULTTYPE(+)='" & Replace(ConsultType, "'", "''") & "'"
                    sSQL = sSQL & "         AND C.DS_CODE= D.DS_CODE(+) "

                    If (bFavourites = True) Then
                        sSQL = sSQL & "       and  decode( C.EMN_CODE,null,'N','Y')='Y'"
                    End If

                    If (sFilter.Length > 0) Then
                        If bAnyWhereSearch = True Then
                            sSQL = sSQL & "       and   upper(decode(A.EMC_DRG_CODE,null,'',A.EMC_DRG_CODE || ' - ') ||  A.EMC_MED_DESC ||  decode(A.EMC_PACKINGSIZE,null,'',' - ' ||A.EMC_PACKINGSIZE) || decode(A.EMC_MANUFACTURER,null,'',' - ' || A.EMC_MANUFACTURER)) like '%" & Replace(sFilter.ToUpper(), "'", "''").Replace(" ", "%' and upper(decode(A.EMC_DRG_CODE,null,'',A.EMC_DRG_CODE || ' - ') ||  A.EMC_MED_DESC ||  decode(A.EMC_PACKINGSIZE,null,'',' - ' ||A.EMC_PACKINGSIZE) || decode(A.EMC_MANUFACTURER,null,'',' - ' || A.EMC_MANUFACTURER)) like '%") & "%' "
                        Else
                            sSQL = sSQL & "       and   upper(decode(A.EMC_DRG_CODE,null,'',A.EMC_DRG_CODE || ' - ') ||  A.EMC_MED_DESC ||  decode(A.EMC_PACKINGSIZE,null,'',' - ' ||A.EMC_PACKINGSIZE) || decode(A.EMC_MANUFACTURER,null,'',' - ' || A.EMC_MANUFACTURER)) like '" & Replace(sFilter.ToUpper(), "'", "''") & "%'"
                        End If
                    End If
                    If AllergyDisplay = False Then
                        sSQL = sSQL & " AND A.EMN_CODE not in (select nvl(EmN_code,0) from " & sClinicalUser & "patientallergies where pt_no='" & Replace(pt_no, "'", "''") & "') "
                    End If
                    sSQL = sSQL & "    AND A.MR_CODE=  E.MR_CODE(+) "
                    sSQL = sSQL & "         AND A.UN_CODE=F.UN_CODE(+)  "
                    ' Sorting uses the department RANK column, where the doctor version uses
                    ' DR_RANK. Null ranks count as 0 and come first.
                    sSQL = sSQL & "          order by nvl(C.RANK,0), A.EMC_MED_DESC "
                    ' The ordered query is wrapped so ROWNUM caps the already sorted rows at 50.
                    sSQL = "SELECT * FROM (" & sSQL & ") WHERE ROWNUM <= 50"
                Else
                    ' Without a department code, the plain catalogue search is used with
                    ' placeholder prescription columns, the same shape as in
                    ' GetExternalMedicineItems.
                    sSQL = " Select A.EMN_CODE ItemCode, A.EMC_MED_DESC || DECODE (A.EMC_PACKINGSIZE, NULL, '', ' - ' || A.EMC_PACKINGSIZE)  ItemName, A.EMC_GENERIC_DESC GenericName, A.EMC_STRENGTH Strength, A.UN_CODE UOMCode, A.MR_CODE RouteCode, decode(A.EMC_DRG_CODE,null,'N','Y') InDrugList, A.EMC_GEN_CODE , "
                    sSQL = sSQL & "B.MR_DESC Route, C.UNC_ALIAS UOM,'' FREQUENCYCODE,'' FREQUENCY,'D' PERIODTYPE,'' PERIOD,'' MRP,'' DOSAGE,'' REMARKS "
                    sSQL = sSQL & "from EXTMEDICINE A, Medroute B,Uom C where A.EMC_ACTIVE='Y' "
                    sSQL = sSQL & "and A.MR_CODE=B.MR_CODE(+) "
                    sSQL = sSQL & "and A.UN_CODE=C.UN_CODE(+) "
                    If (sFilter.Length > 0) Then
                        If bAnyWhereSearch = True Then
                            sSQL = sSQL & "       and   upper(decode(A.EMC_DRG_CODE,null,'',A.EMC_DRG_CODE || ' - ') ||  A.EMC_MED_DESC ||  decode(A.EMC_PACKINGSIZE,null,'',' - ' ||A.EMC_PACKINGSIZE) || decode(A.EMC_MANUFACTURER,null,'',' - ' || A.EMC_MANUFACTURER)) like '%" & Replace(sFilter.ToUpper(), "'", "''").Replace(" ", "%' and upper(decode(A.EMC_DRG_CODE,null,'',A.EMC_DRG_CODE || ' - ') ||  A.EMC_MED_DESC ||  decode(A.EMC_PACKINGSIZE,null,'',' - ' ||A.EMC_PACKINGSIZE) || decode(A.EMC_MANUFACTURER,null,'',' - ' || A.EMC_MANUFACTURER)) like '%") & "%' "
                        Else
                            sSQL = sSQL & "       and   upper(decode(A.EMC_DRG_CODE,null,'',A.EMC_DRG_CODE || ' - ') ||  A.EMC_MED_DESC ||  decode(A.EMC_PACKINGSIZE,null,'',' - ' ||A.EMC_PACKINGSIZE) || decode(A.EMC_MANUFACTURER,null,'',' - ' || A.EMC_MANUFACTURER)) like '" & Replace(sFilter.ToUpper(), "'", "''") & "%'"
                        End If
                    End If
                    If AllergyDisplay = False Then
                        sSQL = sSQL & " AND A.EMN_CODE not in (select  nvl(EmN_code,0) from " & sClinicalUser & "patientallergies where pt_no='" & Replace(pt_no, "'", "''") & "') "
                    End If
                    sSQL = sSQL & "order by A.EMC_MED_DESC "
                    sSQL = "SELECT * FROM (" & sSQL & ") WHERE ROWNUM <= 50"
                End If
            End If

            ' The command text is set only after every branch has finished the SQL string, and the
            ' OLE DB connection was already attached above.
            objOleCmd.CommandText = sSQL

            Using objOleRdr As OleDbDataReader = objOleCmd.ExecuteReader
                oResponseData.Load(objOleRdr)
            End Using
            objOleConn.Close()
            Return oResponseData
        Catch Ex As Exception
            ' Failures are logged in the same way as the other functions, and the caller receives
            ' Nothing.
            objAppSettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), Ex, "", "")
            Return Nothing
        Finally
            objOleCmd.Dispose()
            objOleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the units that are active and flagged for prescription display, with
    ''' UN_AUTOCALCULATE included for the caller, and matches sFilter anywhere in the alias. There
    ''' is no row cap.
    ''' </summary>
    Public Function GetUOM(Optional ByVal sFilter As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleConn As New OleDb.OleDbConnection
        Dim objOleCmd As New OleDb.OleDbCommand
        Dim oResponseData As New DataTable
        Dim sSQL As String = ""
        Dim sErrorMessage As String = ""
        Try
            objOleConn.ConnectionString = objAppSettings.GetConnectionString
            objOleConn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()

            objOleCmd.Connection = objOleConn

            sSQL = " Select UN_CODE, UNC_DESC, UNC_ALIAS,UN_AUTOCALCULATE from UOM where "

            ' The filter is not split on spaces here, so "5 ML" must appear as one run. An empty
            ' filter gives '%%', which matches every non-null alias.
            sSQL = sSQL & " upper(UNC_ALIAS) like '%" & Replace(sFilter.ToUpper(), "'", "''") & "%' and "

            ' Only units with UN_SHOW_PRESC = 1 and UNC_STATUS 'Y' are listed, sorted by alias.
            sSQL = sSQL & " UN_SHOW_PRESC=1 and UNC_STATUS='Y' order by UNC_ALIAS "

            objOleCmd.CommandText = sSQL

            Using objOleRdr As OleDbDataReader = objOleCmd.ExecuteReader
                oResponseData.Load(objOleRdr)
            End Using

            objOleConn.Close()
            Return oResponseData
        Catch Ex As Exception
            objAppSettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), Ex, "", "")
            Return Nothing
        Finally
            objOleCmd.Dispose()
            objOleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active dosage frequencies from the clinical-user dosagemast table, filtered on a
    ''' display text. _RegionalLang = "Y" switches both the provider (Oracle client) and the text
    ''' column (the regional-language one), while any other value uses OLE DB and DSC_ALIAS.
    ''' </summary>
    Public Function GetFrequency(Optional ByVal sFilter As String = "", Optional ByVal _RegionalLang As String = "N") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleConn As New OleDb.OleDbConnection
        Dim objOleCmd As New OleDb.OleDbCommand
        Dim objOraConn As New OracleClient.OracleConnection
        Dim objOraCmd As New OracleClient.OracleCommand
        Dim oResponseData As New DataTable
        Dim sSQL As String = ""
        Dim sErrorMessage As String = ""
        Try
            ' The prefix is read before either connection opens, because it is needed in the FROM
            ' clause whichever provider is used.
            sClinicalUser = objAppSettings.GetClinicalUser()
            If _RegionalLang = "Y" Then
                objOraConn.ConnectionString = objAppSettings.GetConnectionStringForFunc
                objOraConn.Open()
                objOraCmd.Connection = objOraConn
            Else
                objOleConn.ConnectionString = objAppSettings.GetConnectionString
                objOleConn.Open()
                objOleCmd.Connection = objOleConn
            End If

            sSQL = " Select A.FM_CODE,A.DS_CODE, A.DSC_DESC,"
            If _RegionalLang = "Y" Then
                ' The regional text is aliased as DSC_ALIAS, so callers read the same column name
                ' in both languages.
                sSQL = sSQL & " A.DSC_DOSAGEREGLANG DSC_ALIAS,"
            Else
                sSQL = sSQL & " A.DSC_ALIAS DSC_ALIAS,"
            End If
            sSQL = sSQL & " A.QTY, A.DURATION, A.DURTYPE,nvl(A.DSC_AUTOFREQTIMECHANGE,'N') AUTOTIMECHANGE, "
            ' dosagecount is 'Y' when freqsubdetl has at least one row for this frequency's
            ' FM_CODE, and 'N' when the count is zero.
            sSQL = sSQL & " decode((select count(*) from freqsubdetl where freqsubdetl.fm_code(+)=A.fm_code),0,'N','Y') dosagecount"
            ' The prefix comes straight before dosagemast, which matches the DOSAGEMAST join used
            ' in the favourites queries.
            sSQL = sSQL & " from " & sClinicalUser & "dosagemast A where  DSC_Status='Y' "

            If _RegionalLang = "Y" Then
                ' Filtering and sorting use the regional column so that they match the text being
                ' displayed. An empty filter matches every non-null value.
                sSQL = sSQL & " and upper(DSC_DOSAGEREGLANG) like '%" & Replace(sFilter.ToUpper(), "'", "''") & "%'  "
                sSQL = sSQL & "  order by DSC_DOSAGEREGLANG "

                objOraCmd.CommandText = sSQL

                Using objOraRdr As OracleDataReader = objOraCmd.ExecuteReader
                    oResponseData.Load(objOraRdr)
                End Using

                objOraConn.Close()
            Else
                ' In the default language, the filter and sort use DSC_ALIAS. Each branch executes
                ' its own command because the providers differ.
                sSQL = sSQL & " and upper(DSC_ALIAS) like '%" & Replace(sFilter.ToUpper(), "'", "''") & "%'  "
                sSQL = sSQL & "    order by DSC_ALIAS "

                objOleCmd.CommandText = sSQL

                Using objOleRdr As OleDbDataReader = objOleCmd.ExecuteReader
                    oResponseData.Load(objOleRdr)
                End Using

                objOleConn.Close()
            End If

            Return oResponseData
        Catch Ex As Exception
            objAppSettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), Ex, "", "")
            Return Nothing
        Finally
            ' All four provider objects are disposed here whichever branch ran, so none is left
            ' open after an exception.
            objOleCmd.Dispose()
            objOleConn.Dispose()
            objOraCmd.Dispose()
            objOraConn.Dispose()
        End Try
    End Function
#End Region

End Class
