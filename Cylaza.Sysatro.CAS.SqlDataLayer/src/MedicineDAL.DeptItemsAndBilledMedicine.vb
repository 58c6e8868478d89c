' Lists selectable medicine items and medicines billed to a patient by building Oracle SQL over
' the medicine master tables and loading the results into DataTables. Each function opens its own
' connection and builds the query text piece by piece. It binds user values as parameters in the
' same order their placeholders appear, loads the reader into a DataTable and disposes the ADO.NET
' objects in Finally. Both functions set the class's shared sClinicalUser field from AppSettings
' before building SQL, because that value is prefixed to some table names. On any exception they
' log through AppSettings.SaveTextToFile and return Nothing instead of rethrowing.
Imports System.Web.HttpContext
Imports System.Data.OleDb

Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer.MedicineDAL.dsMedicine
Imports System.Reflection

Partial Public Class MedicineDAL



    ''' <summary>
    ''' Returns one row per active medicine item, with generic, route, unit, category and stock
    ''' columns, or Nothing after logging an error. A non-empty DoCode outer-joins deptmedicine for
    ''' that code and ConsultType and adds favourite rank, dosage, frequency and period. An empty
    ''' DoCode lists items with those columns blank. OraConn equal to "Y" selects the OracleClient
    ''' path, and any other value selects OleDb. A DispRowCount of zero or less removes the row cap.
    ''' </summary>
    Public Function GetMedicineItemsDept(Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal ConsultType As String = "O", Optional ByVal GenericCode As String = "", Optional ByVal sFilter As String = "", Optional ByVal PharmacyCode As String = "", Optional ByVal MedcategoryCode As String = "", Optional ByVal bAnyWhereSearch As Boolean = True, Optional ByVal DispRowCount As Integer = 50, Optional ByVal AllergyItemDisplay As Boolean = True, Optional ByVal pt_no As String = "", Optional ByVal ShowStoreStock As Boolean = False, Optional ByVal HideItem As Boolean = False, Optional ByVal OraConn As String = "", Optional ByVal MedGroupCode As String = "") As DataTable

        ' AppSettings supplies both connection strings, the clinical schema prefix and the error
        ' logger used in Catch.
        Dim conn As New AppSettings
        Dim cnSysatro As New OleDbConnection
        Dim cmdSysatro As New OleDbCommand

        ' Both provider pairs are created up front so Finally can dispose all four, whichever path
        ' actually ran.
        Dim ocn As New OracleConnection
        Dim ocm As New OracleCommand

        Dim dTable As New DataTable
        Dim _return As DataTable
        Dim sCommand As String = ""
        Dim strErrMsg As String = ""

        Dim paramValues As New List(Of String)
        ' Stores the value and returns its placeholder in one step, so the list order always
        ' matches the order placeholders appear in the SQL text. A null value is stored as an
        ' empty string. With OraConn "Y" the first call yields ":p1" and the second ":p2",
        ' matching the names p1 and p2 bound later. With OleDb every call yields "?", which is
        ' bound by position.
        Dim addParam As Func(Of String, String) = Function(value As String)
                                                      paramValues.Add(If(value, ""))
                                                      If OraConn = "Y" Then
                                                          Return ":p" & paramValues.Count.ToString()
                                                      End If
                                                      Return "?"
                                                  End Function

        Try

            If OraConn = "Y" Then
                ocn.ConnectionString = conn.GetConnectionStringForFunc()
                ocn.Open()
                ocm.Connection = ocn

            Else

                cnSysatro.ConnectionString = conn.GetConnectionString()
                cnSysatro.Open()
                cmdSysatro.Connection = cnSysatro
            End If

            ' The value is concatenated directly before table names such as DOSAGEMAST and
            ' patientallergies, so any separator those names need must already be part of it.
            sClinicalUser = conn.GetClinicalUser()

            If DoCode.Length > 0 Then

                sCommand = "   Select C.DPC_CONSULTTYPE CONSULT_TYPE,A.CM_CODE GenericCode,CMC_DESC GenericName,A.CMC_ALIAS GenericAlias,A.CMC_DOUBLEVERIFICATION, "

                ' SLNO numbers rows by favourite rank, then by name. Items with no deptmedicine
                ' row take rank 0 through NVL.
                sCommand = sCommand & "   ROW_NUMBER() OVER (ORDER BY NVL (C.RANK, 0), B.ITC_DESC) SLNO,"

                ' Favourites is 'Y' only when the outer join found a deptmedicine row for this
                ' DoCode and ConsultType.
                sCommand = sCommand & "          B.IT_CODE ItemCode,B.ITC_DESC ItemName, nvl(B.ITC_DESCPRINT,B.ITC_DESC) ItemPrintName,B.ITC_ALIAS ItemAlias,decode( C.IT_CODE,null,'N','Y') Favourites,  "
                sCommand = sCommand & "         B.ITC_STRENGTH Strength, B.ITC_DRGCODE DrugCode,B.ITC_CAT_TYPE CATAGORY,DECODE(NVL(ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE, "
                sCommand = sCommand & "         D.DSC_ALIAS FREQUENCY, "

                sCommand = sCommand & "          D.DS_CODE FREQUENCYCODE,C.RM_CODE, "
                sCommand = sCommand & "          C.PERIOD_TYPE PERIODTYPE, "
                sCommand = sCommand & "          C.PERIOD_TYPE PERIODTYPE, "
                sCommand = sCommand & "         D.FM_CODE FMCODE, "

                sCommand = sCommand & " decode(C.dp_code,null,'N','Y') favourite, "


                sCommand = sCommand & "          C.PERIOD PERIOD, "
                ' MRP per dispensing unit: type 'N' keeps ITN_MRP, 'B' divides by strip and pack,
                ' and any other type divides by strip only. A null or zero strip counts as 1 and a
                ' null pack as 1. Example: MRP 100, strip 10, pack 2 gives 5 for 'B' and 10
                ' otherwise. Only the OracleClient text rounds to 4 decimals.
                If OraConn = "Y" Then
                    sCommand = sCommand & "   DECODE(B.itc_mrptype,'N', NVL (B.ITN_MRP, 0),'B', round(  NVL (B.ITN_MRP, 0)/ DECODE (NVL (B.itn_strip, 0), 0, 1, B.itn_strip) / NVL (B.itn_pack, 1),4),round( NVL (B.ITN_MRP, 0)/ DECODE (NVL (B.itn_strip, 0), 0, 1, B.itn_strip),4)) MRP, "
                Else
                    sCommand = sCommand & "   Decode(B.itc_mrptype,'N',nvl(B.ITN_MRP,0),'B', nvl(B.ITN_MRP,0)/ decode(nvl(B.itn_strip,0),0,1,B.itn_strip)/ nvl(B.itn_pack,1), nvl(B.ITN_MRP,0)/ decode(nvl(B.itn_strip,0),0,1,B.itn_strip) ) MRP, "
                End If

                sCommand = sCommand & "          initcap(C.REMARKS) REMARKS, "
                sCommand = sCommand & "          C.DOSAGEQTY DOSAGE, E.MR_DESC Route, E.MR_CODE RouteCode,  decode(UOMFAV.UN_CODE,NULL,B.UN_CODE_DOSAGE_DEFAULT,UOMFAV.UN_CODE) UOMCode, decode(UOMFAV.UNC_ALIAS,NULL,F.UNC_ALIAS,UOMFAV.UNC_ALIAS) UOM, decode(B.ITC_DRGCODE,null,'N','Y') InDrugList, "
                sCommand = sCommand & "  G.MCC_ALIAS CATGALIAS "
                ' The stock column is always present, blank without a PharmacyCode. Its
                ' placeholder comes before the WHERE-clause placeholders because the select list
                ' is built first.
                If PharmacyCode.Length > 0 Then
                    sCommand = sCommand & "          ,(SELECT itn_qoh FROM phameddetl WHERE ou_code  = (Select ou_code from pharmacy where ph_code=" & addParam(PharmacyCode) & ") AND it_code = B.it_code) stock  "
                Else
                    sCommand = sCommand & "          ,'' stock  "
                End If
                ' Storestock exists only when ShowStoreStock is set, so callers must not expect
                ' the column otherwise.
                If ShowStoreStock Then
                    sCommand = sCommand & "          ,(SELECT sum(itn_qoh) FROM pstmeddetl WHERE it_code = B.it_code) Storestock  "

                End If


                ' Oracle (+) marks the optional side of each join, so items without a favourite,
                ' dosage, route, unit or category row are still returned.
                sCommand = sCommand & "          from  Medgencomb A,meddesc B,deptmedicine C, " & sClinicalUser & "DOSAGEMAST D, medroute E, UOM F , UOM UOMFAV,MEDCATEGORY G where  "
                sCommand = sCommand & "          A.CM_CODE=B.CM_CODE and "
                sCommand = sCommand & "          B.IT_CODE=C.IT_CODE(+) "
                ' Putting DoCode and ConsultType on the (+) side makes them part of the join
                ' rather than filters, so non-favourite items survive with a null C row.
                sCommand = sCommand & "          and C.DP_CODE(+)=" & addParam(DoCode)
                sCommand = sCommand & "          AND A.CMC_STATUS='Y' AND B.ITC_STATUS='Y' "
                sCommand = sCommand & "          and C.DPC_CONSULTTYPE(+)=" & addParam(ConsultType)
                sCommand = sCommand & "         AND C.DS_CODE= D.DS_CODE(+) "
                sCommand = sCommand & "         AND B.ITC_Medicine= 'Y' "

                ' With the default True, only items that matched a deptmedicine row are kept.
                If bFavourites = True Then
                    sCommand = sCommand & "       and  decode( C.IT_CODE,null,'N','Y')='Y'"
                End If

                If MedcategoryCode.Length > 0 Then
                    sCommand = sCommand & "       and  B.MC_CODE=" & addParam(MedcategoryCode)
                End If

                If MedGroupCode.Length > 0 Then
                    sCommand = sCommand & "       and  B.MG_CODE=" & addParam(MedGroupCode)
                End If


                ' Both sides are upper-cased for a case-insensitive match. For "para", anywhere
                ' search binds "%PARA%" and prefix search binds "PARA%".
                If sFilter.Length > 0 Then
                    If bAnyWhereSearch Then
                        sCommand = sCommand & "       and   upper(B.ITC_DESC) like " & addParam("%" & sFilter.ToUpper & "%")
                    Else
                        sCommand = sCommand & "       and   upper(B.ITC_DESC) like " & addParam(sFilter.ToUpper & "%")
                    End If
                End If

                If GenericCode.Length > 0 Then
                    sCommand = sCommand & "       and   A.CM_CODE=" & addParam(GenericCode)
                End If
                ' The row count is appended as a literal, not through addParam, so it takes no
                ' place in the placeholder numbering.
                If DispRowCount > 0 Then
                    sCommand = sCommand & " AND ROWNUM <= " & DispRowCount
                End If

                ' Excludes generics the patient is allergic to, either directly by cm_code or
                ' through combination rows whose ge_code appears in the patient's allergies. pt_no
                ' is bound twice, once per subquery.
                If AllergyItemDisplay = False Then
                    ' NVL replaces null codes with 'N', because a null in a NOT IN list would make
                    ' the condition unknown for every row.
                    sCommand = sCommand & " AND A.CM_CODE not in (select nvl(cm_code,'N') from " & sClinicalUser & "patientallergies where pt_no=" & addParam(pt_no) & " "
                    sCommand = sCommand & " union all select CM_CODE from medcombdetl where ge_code in (SELECT NVL(GE_code,'N')  FROM " & sClinicalUser & "patientallergies where pt_no=" & addParam(pt_no) & "))"
                End If
                If HideItem Then
                    sCommand = sCommand & " AND NVL(B.ITC_BLOCK,'N')='N' "
                End If
                sCommand = sCommand & "    AND B.MR_CODE=  E.MR_CODE(+) "
                sCommand = sCommand & "         AND B.UN_CODE_DOSAGE_DEFAULT=F.UN_CODE(+)  "
                ' UOMFAV joins the unit chosen on the favourite row, and the select list prefers
                ' it over the item's default unit F.
                sCommand = sCommand & "         AND C.UN_CODE = UOMFAV.UN_CODE(+)  "
                sCommand = sCommand & "          AND B.MC_CODE=G.MC_CODE(+)"
                sCommand = sCommand & "          order by nvl(C.RANK,0), B.ITC_DESC "
            Else


                ' Without a DoCode there is no deptmedicine join. Favourites is fixed at 'N',
                ' favourite columns are blank and MRP is the raw ITN_MRP.
                sCommand = "   Select A.CM_CODE GenericCode,CMC_DESC GenericName,A.CMC_ALIAS GenericAlias,A.CMC_DOUBLEVERIFICATION, "

                sCommand = sCommand & "   ROW_NUMBER() OVER (ORDER BY B.ITC_DESC) SLNO,B.ITC_CAT_TYPE CATAGORY,"

                sCommand = sCommand & "         B.IT_CODE ItemCode,B.ITC_DESC ItemName, nvl(B.ITC_DESCPRINT,B.ITC_DESC) ItemPrintName,B.ITC_ALIAS ItemAlias,'N' Favourites, "
                sCommand = sCommand & "         B.ITC_STRENGTH Strength,  B.ITC_DRGCODE DrugCode,DECODE(NVL(ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE, "
                sCommand = sCommand & "          '' FREQUENCY,'' FREQUENCYCODE,'' PERIODTYPE,'' PERIOD,'' REMARKS,B.ITN_MRP MRP,'' DOSAGE,  C.MR_DESC Route, C.MR_CODE RouteCode,  B.UN_CODE_DOSAGE_DEFAULT UOMCode, D.UNC_ALIAS UOM, decode(B.ITC_DRGCODE,null,'N','Y') InDrugList,"
                sCommand = sCommand & "  E.MCC_ALIAS CATGALIAS"

                If PharmacyCode.Length > 0 Then
                    sCommand = sCommand & "          ,(SELECT itn_qoh FROM phameddetl WHERE ou_code  = (Select ou_code from pharmacy where ph_code=" & addParam(PharmacyCode) & ") AND it_code = B.it_code) stock  "
                Else
                    sCommand = sCommand & "          ,'' stock  "
                End If

                If ShowStoreStock Then
                    sCommand = sCommand & "          ,(SELECT sum(itn_qoh) FROM pstmeddetl WHERE it_code = B.it_code) Storestock  "

                End If

                ' Here sClinicalUser is used only by the allergy filter, because DOSAGEMAST is not
                ' joined.
                sCommand = sCommand & "           from  Medgencomb A,meddesc B, medroute C, UOM D,MEDCATEGORY E where  "
                sCommand = sCommand & "          A.CM_CODE=B.CM_CODE  "
                sCommand = sCommand & "          AND A.CMC_STATUS='Y'  AND B.ITC_STATUS='Y' "

                If sFilter.Length > 0 Then
                    If bAnyWhereSearch Then
                        sCommand = sCommand & "       and   upper(B.ITC_DESC) like " & addParam("%" & sFilter.ToUpper & "%")
                    Else
                        sCommand = sCommand & "       and   upper(B.ITC_DESC) like " & addParam(sFilter.ToUpper & "%")
                    End If
                End If

                If GenericCode.Length > 0 Then
                    sCommand = sCommand & "       and   A.CM_CODE=" & addParam(GenericCode)
                End If
                If MedcategoryCode.Length > 0 Then
                    sCommand = sCommand & "       and  B.MC_CODE=" & addParam(MedcategoryCode)
                End If
                If MedGroupCode.Length > 0 Then
                    sCommand = sCommand & "       and  B.MG_CODE=" & addParam(MedGroupCode)
                End If

                If AllergyItemDisplay = False Then
                    sCommand = sCommand & " AND A.CM_CODE not in (select nvl(cm_code,'N') from " & sClinicalUser & "patientallergies where pt_no=" & addParam(pt_no) & " "
                    sCommand = sCommand & " union all select CM_CODE from medcombdetl where ge_code in (SELECT NVL(GE_code,'N')  FROM " & sClinicalUser & "patientallergies where pt_no=" & addParam(pt_no) & "))"
                End If
                If HideItem Then
                    sCommand = sCommand & " AND NVL(B.ITC_BLOCK,'N')='N' "
                End If
                sCommand = sCommand & "   AND B.MR_CODE=  C.MR_CODE(+) "
                sCommand = sCommand & "         AND B.UN_CODE_DOSAGE_DEFAULT=D.UN_CODE(+)  "
                sCommand = sCommand & "         AND B.ITC_Medicine= 'Y' "
                sCommand = sCommand & "          AND B.MC_CODE=E.MC_CODE(+)"

                sCommand = sCommand & "          order by B.ITC_DESC "
                ' Wrapping the ordered query makes ROWNUM count rows after sorting, so the cap
                ' keeps the first N items by description.
                If DispRowCount > 0 Then sCommand = "SELECT * FROM (" & sCommand & ") WHERE ROWNUM <= " & DispRowCount

            End If

            If OraConn = "Y" Then
                ocm.CommandText = sCommand
                ' Parameters are named p1..pN in list order. OracleClient matches them to ":pN" by
                ' name, and OleDb ignores the names and binds by position.
                For i As Integer = 0 To paramValues.Count - 1
                    ocm.Parameters.AddWithValue("p" & (i + 1).ToString(), paramValues(i))
                Next
                ' DataTable.Load takes its column names from the SQL aliases, which callers read
                ' by name.
                Using drSysatro As OracleDataReader = ocm.ExecuteReader()
                    'save the data to the datatable
                    dTable.Load(drSysatro)
                End Using
                ocn.Close()
            Else
                cmdSysatro.CommandText = sCommand
                For i As Integer = 0 To paramValues.Count - 1
                    cmdSysatro.Parameters.AddWithValue("p" & (i + 1).ToString(), paramValues(i))
                Next
                Using drSysatro As OleDbDataReader = cmdSysatro.ExecuteReader()
                    'save the data to the datatable
                    dTable.Load(drSysatro)
                End Using
                cnSysatro.Close()
            End If


            _return = dTable
        Catch ex As Exception

            ' Logs the class, method, message and request URL, then returns Nothing, so callers
            ' must test for Nothing rather than catch an exception.
            conn.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            _return = Nothing
        Finally
            ' Disposing closes any connection still open after an exception; objects of the unused
            ' provider were never opened.
            cmdSysatro.Dispose()
            cnSysatro.Dispose()
            ocm.Dispose()
            ocn.Dispose()
        End Try
        Return _return
    End Function

    ''' <summary>
    ''' Returns items from non-cancelled bills for a patient, optionally filtered by Do_Code, bill
    ''' date and description, capped at 50 rows by name. There is one row per bill line, so an item
    ''' billed several times appears several times with its BILLEDDATE. Column names largely follow
    ''' the list from GetMedicineItemsDept, with favourite fields blank. Errors, including
    ''' unparseable dates or a null Pt_No, are logged and Nothing is returned.
    ''' </summary>
    Public Function GetBilledMedicine(ByVal Pt_No As String, Optional ByVal Do_Code As String = "", Optional ByVal Fr_Date As String = "", Optional ByVal To_Date As String = "", Optional ByVal SearchItDesc As String = "", Optional ByVal GetAllMed As Boolean = False) As DataTable

        Dim conn As New AppSettings
        Dim cnSysatro As New OleDbConnection
        Dim cmdSysatro As New OleDbCommand

        ' ClassDbFunctions is used only to parse the date strings.
        Dim oFunc As New ClassDbFunctions

        Dim dTable As New DataTable
        Dim _return As DataTable
        Dim sCommand As String = ""
        Dim strErrMsg As String = ""
        Dim DateFr As Date
        Dim DateTo As Date

        Try

            cnSysatro.ConnectionString = conn.GetConnectionString()
            cnSysatro.Open()

            sClinicalUser = conn.GetClinicalUser()


            cmdSysatro.Connection = cnSysatro

            ' Dates must be in dd/MM/yyyy form. A parse failure throws into Catch, so the call
            ' returns Nothing instead of running an unfiltered query. A blank date skips parsing
            ' and leaves the variable at its default.
            If Fr_Date.Trim.Length > 0 Then
                If Not oFunc.ConvertToDate(Fr_Date, DateFr, "dd/MM/yyyy") Then
                    Throw New Exception("Error In From Date")
                End If
            End If

            If To_Date.Trim.Length > 0 Then
                If Not oFunc.ConvertToDate(To_Date, DateTo, "dd/MM/yyyy") Then
                    Throw New Exception("Error In To Date")
                End If
            End If

            sCommand = "   SELECT A.CM_CODE GenericCode, "
            sCommand = sCommand & "         CMC_DESC GenericName, "
            sCommand = sCommand & "         A.CMC_ALIAS GenericAlias, "
            sCommand = sCommand & "         ROW_NUMBER () OVER (ORDER BY B.ITC_DESC) SLNO, "
            sCommand = sCommand & "         B.IT_CODE ItemCode, "
            sCommand = sCommand & "         B.ITC_DESC ItemName, "
            sCommand = sCommand & "         NVL (B.ITC_DESCPRINT, B.ITC_DESC) ItemPrintName, "
            sCommand = sCommand & "         B.ITC_ALIAS ItemAlias, "
            sCommand = sCommand & "         'N' Favourites, "
            sCommand = sCommand & "         B.ITC_STRENGTH Strength, "
            sCommand = sCommand & "         B.ITC_DRGCODE DrugCode, "
            sCommand = sCommand & "         '' FREQUENCY, "
            sCommand = sCommand & "         '' FREQUENCYCODE, "
            sCommand = sCommand & "         '' PERIODTYPE, "
            sCommand = sCommand & "         '' PERIOD, "
            sCommand = sCommand & "         '' REMARKS, "
            sCommand = sCommand & "         B.ITN_MRP MRP, "
            sCommand = sCommand & "         '' DOSAGE, "
            sCommand = sCommand & "         C.MR_DESC Route, "
            sCommand = sCommand & "         C.MR_CODE RouteCode, "
            sCommand = sCommand & "         B.UN_CODE_DOSAGE_DEFAULT UOMCode, "
            sCommand = sCommand & "         D.UNC_ALIAS UOM, "
            sCommand = sCommand & "         DECODE (B.ITC_DRGCODE, NULL, 'N', 'Y') InDrugList, "
            ' BILLEDDATE comes from the bill header E, which joins to its lines F on BMC_SLNO.
            sCommand = sCommand & "         '' stock, E.BMD_DATE BILLEDDATE "
            sCommand = sCommand & "    FROM Medgencomb A, "
            sCommand = sCommand & "         meddesc B, "
            sCommand = sCommand & "         medroute C, "
            sCommand = sCommand & "         UOM D, PBILLMAST E, PBILLDETL F "
            sCommand = sCommand & "   WHERE     A.CM_CODE = B.CM_CODE "
            sCommand = sCommand & "         AND E.BMC_SLNO= F.BMC_SLNO "
            sCommand = sCommand & "         AND B.MR_CODE = C.MR_CODE(+) "
            sCommand = sCommand & "         AND F.IT_CODE= B.IT_CODE "
            sCommand = sCommand & "         AND B.UN_CODE_DOSAGE_DEFAULT = D.UN_CODE(+) "
            ' NVL treats a null cancel flag as not cancelled.
            sCommand = sCommand & "         AND NVL(E.BMC_CANCEL,'N')='N' "

            ' OleDb binds "?" by position, so the Add calls must follow the placeholder order in
            ' the text: PT_NO, then DO_CODE, then ITC_DESC. The names are not used for matching.
            sCommand = sCommand & "         AND E.PT_NO = ? "
            cmdSysatro.Parameters.AddWithValue("PT_NO", Pt_No.Trim)
            If Do_Code.Trim.Length > 0 Then
                sCommand = sCommand & "         AND E.DO_CODE= ? "
                cmdSysatro.Parameters.AddWithValue("DO_CODE", Do_Code.Trim)
            End If
            ' From date only: bills on that single day. TRUNC drops the time part of BMD_DATE.
            If Fr_Date.Trim.Length > 0 AndAlso To_Date.Trim.Length <= 0 Then
                ' Formatting with the invariant culture keeps day/month order and slash separators
                ' matching the TO_DATE mask, whatever the server culture is.
                sCommand = sCommand & "         AND TRUNC(E.BMD_DATE) = TO_DATE('" & DateFr.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','DD/MM/YYYY')   "
            End If
            ' Both dates given: an inclusive day range.
            If Fr_Date.Trim.Length > 0 And To_Date.Trim.Length > 0 Then

                sCommand = sCommand & "         AND TRUNC(E.BMD_DATE) BETWEEN TO_DATE('" & DateFr.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','DD/MM/YYYY')  AND TO_DATE('" & DateTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','DD/MM/YYYY')   "
            End If

            ' With no dates, GetAllMed False limits to today's bills and True applies no date
            ' filter. A To_Date without a From_Date also applies no date filter.
            If GetAllMed = False AndAlso Fr_Date.Trim.Length <= 0 AndAlso To_Date.Trim.Length <= 0 Then
                sCommand = sCommand & "         AND TRUNC(E.BMD_DATE)  = trunc(SYSDATE)   "
            End If

            ' The search text is upper-cased and wrapped in "%" so it matches anywhere in the
            ' description.
            If SearchItDesc.Trim.Length > 0 Then
                sCommand = sCommand & "         AND  upper(B.ITC_DESC) like ?"
                cmdSysatro.Parameters.AddWithValue("ITC_DESC", "%" & SearchItDesc.ToUpper & "%")
            End If

            ' ORDER BY sits inside the subquery so the 50-row ROWNUM cap applies after sorting.
            sCommand = sCommand & "ORDER BY B.ITC_DESC "
            ' Fixed cap of the first 50 rows by description.
            sCommand = "SELECT * FROM (" & sCommand & ") WHERE ROWNUM <= 50"

            cmdSysatro.CommandText = sCommand

            Using drSysatro As OleDbDataReader = cmdSysatro.ExecuteReader()

                'save the data to the datatable
                dTable.Load(drSysatro)

            End Using
            cnSysatro.Close()
            _return = dTable

        Catch ex As Exception

            conn.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            _return = Nothing
        Finally
            ' Disposal runs on every path; the connection is disposed even when an exception
            ' skipped Close.
            cmdSysatro.Dispose()
            cnSysatro.Dispose()

        End Try

        Return _return

    End Function

End Class
