' Reads prescription data from an Oracle database: a common-medicine template list with pharmacy
' stock, the mandatory checklists still missing for an admission, the marked state of drug
' requests, emergency consultations and their medication orders, and a patient's earlier
' outpatient prescriptions. Each function opens its own connection from AppSettings, runs its
' queries, loads the rows into a DataTable and disposes the command and connection in Finally, so
' no connection outlives a call. Most functions use OleDb with positional ? placeholders, while
' LoadERMedforPR uses the Oracle client with named parameters and a separate connection string.
' Several functions write the clinical user text into the shared sClinicalUser field, and each
' call overwrites it; that text is glued directly in front of some table names. Failures are
' logged with the current request URL, after which some functions rethrow a wrapped exception and
' others return Nothing.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Common
Imports Cylaza.Sysatro.CAS.Core.Entities
Imports Cylaza.Sysatro.CAS.Core.Interfaces
Imports System.Data.OracleClient


Partial Public Class PrescriptionDAL


#Region "Methods which are commented"

    ''' <summary>
    ''' Method to Load PrescriptionTemplateAll template
    ''' </summary>
    Public Function PrescriptionTemplateAll(ByVal PatientNo As String, ByVal TempCode As String, Optional ByVal DoCode As String = "", Optional ByVal sFilter As String = "", Optional ByVal GenericCode As String = "", Optional ByVal PharmacyCode As String = "", Optional ByVal ConsulationType As String = "O", Optional ByVal AllergyItemDisplay As Boolean = True) As DataTable
        ' Returns every common-medicine template line joined to its dosage, unit, item, route,
        ' remark, generic and category lookups, plus the stock held by the chosen pharmacy. On
        ' failure it logs and throws a wrapped exception rather than returning Nothing.
        Dim oAppSett As New AppSettings
        Dim oCon As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim oDs As New DataTable
        Dim oStr As New Text.StringBuilder
        Dim OPConsulationType As String = ""
        Dim oFilterTable As String = ""
        Dim oPrescDeal As New IPPrescriptionDAL


        Try
            oCon.ConnectionString = oAppSett.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon
            ' The returned text is concatenated straight onto DOSAGEMAST and remarks, so the
            ' tables actually joined depend on what AppSettings returns.
            OPConsulationType = oAppSett.GetClinicalUser()

            oStr.Append("  SELECT A.CON_CMCODE GenericCode, ")
            oStr.Append("         A.IT_CODE ItemCode, ")
            oStr.Append("         A.con_number Dosage, ")
            oStr.Append("         C.UNC_ALIAS UOM, ")
            oStr.Append("         D.ITC_DESC MedicineName, ")
            oStr.Append("         A.CON_DAYS Period, ")
            ' A null period type defaults to 'D' here, and the DECODE below also falls back to
            ' 'Days', so 'W' gives 'Weeks' while a null or unrecognised code gives 'Days'.
            oStr.Append("         NVL (A.CON_PERIOD_TYPE, 'D') PeriodType, ")
            oStr.Append("         E.MR_DESC Route, ")
            oStr.Append("         D.ITC_STRENGTH Strength, ")
            oStr.Append("         B.FM_CODE FMCODE, ")
            oStr.Append("         D.ITC_CAT_TYPE CATAGORY, ")
            oStr.Append("         A.CON_MRCODE RouteCode, ")
            oStr.Append("         DECODE (A.CON_PERIOD_TYPE, ")
            oStr.Append("                 'H', 'Hours', ")
            oStr.Append("                 'D', 'Days', ")
            oStr.Append("                 'W', 'Weeks', ")
            oStr.Append("                 'M', 'Months', ")
            oStr.Append("                 'Y', 'Years', ")
            oStr.Append("                 'Days') ")
            oStr.Append("            PeriodTypeDesc, ")
            ' When the outer join finds no dosage master row, or its alias is null, the insulin
            ' dosage text on the template line is used as the frequency.
            oStr.Append("         NVL (B.DSC_ALIAS, A.INSULINDOSAGE) Frequency, ")
            oStr.Append("         NVL (A.con_qty, 0) TotalQty, ")
            oStr.Append("         A.CON_DSCODE FrequencyCode, ")
            oStr.Append("         A.CON_UNCODE UOMCode, ")
            oStr.Append("         F.RM_CODE RemarkCode, ")
            oStr.Append("         F.RMC_DESC Remarks, ")
            oStr.Append("         NVL (D.ITN_MRP, 0) MRP, ")
            oStr.Append("         G.CMC_DESC GenericName, ")
            oStr.Append("         G.CM_CODE, ")
            ' This correlated subquery finds the on-hand quantity of this item in the organisation
            ' unit of the pharmacy whose code is bound below. When no stock row exists, stock
            ' comes back null, not zero.
            oStr.Append("         (SELECT itn_qoh ")
            oStr.Append("            FROM phameddetl ")
            oStr.Append("           WHERE ou_code = (SELECT ou_code ")
            oStr.Append("                              FROM pharmacy ")
            oStr.Append("                             WHERE ph_code = ?) ")
            oStr.Append("                 AND it_code = D.it_code) ")
            oStr.Append("            stock, ")
            oStr.Append("         NVL (B.DSC_AUTOFREQTIMECHANGE, 'N') AutoTimeChange, ")
            oStr.Append("         NVL (B.QTY, 0) changeqty, ")
            oStr.Append("         H.MCC_ALIAS CATGALIAS, ")
            ' Only an explicit 'Y' yields 'Y'; null and every other value yield 'N'.
            oStr.Append("         DECODE (NVL (D.ITC_CONSUMABLE, 'N'), 'Y', 'Y', 'N') ISCONSUMABLE ")
            oStr.Append("    FROM COMMONMEDICINEdetl A, ")
            oStr.Append("    COMMONMEDICINEmast , ")
            oStr.Append("         " & OPConsulationType & "DOSAGEMAST B, ")
            oStr.Append("         UOM C, ")
            oStr.Append("         MEDDESC D, ")
            oStr.Append("         MedRoute E, ")
            oStr.Append("         " & OPConsulationType & "remarks F, ")
            oStr.Append("         Medgencomb G, ")
            oStr.Append("         MEDCATEGORY H ")
            ' This join to MEDDESC has no (+), so a template line whose item code has no MEDDESC
            ' row is dropped. The (+) joins that follow keep the line and leave that lookup's
            ' columns null.
            oStr.Append("   WHERE     A.IT_CODE = D.IT_CODE ")
            oStr.Append("         AND A.CON_DSCODE = B.DS_CODE(+) ")
            oStr.Append("         AND A.CON_UNCODE = C.UN_CODE(+) ")
            oStr.Append("         AND COMMONMEDICINEmast.CO_CODE =A.CO_CODE  ")
            oStr.Append("         AND A.CON_CMCODE = D.CM_CODE(+) ")
            oStr.Append("         AND A.CON_MRCODE = E.MR_CODE(+) ")
            oStr.Append("         AND A.CON_RMCODE = F.RM_CODE(+) ")
            oStr.Append("         AND A.CON_CMCODE = G.CM_CODE(+) ")
            oStr.Append("         AND D.MC_CODE = H.MC_CODE(+) ")
            ' Zero or null sort orders are mapped to 9999, which puts them after any numbered
            ' entries. For example, masters ordered 2, 0 and 1 come out as 1, 2, then the 0 one,
            ' and lines within a master are ordered the same way.
            oStr.Append("ORDER BY DECODE (NVL (CMN_SORTORDER, 0), 0, 9999, CMN_SORTORDER),DECODE (NVL (A.CON_SORTORDER, 0), 0, 9999, A.CON_SORTORDER) ")

            oCmd.CommandText = oStr.ToString
            ' This is the only placeholder, the ph_code inside the stock subquery. Nothing is
            ' converted to an empty string.
            oCmd.Parameters.AddWithValue("?", If(PharmacyCode, ""))

            Using oDr As OleDbDataReader = oCmd.ExecuteReader
                oDs.Load(oDr)
            End Using

            Return oDs
        Catch ex As Exception
            ' The log message reads HttpContext.Current.Request, so this path relies on running
            ' inside a web request.
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to PrescriptionTemplateAll", ex)
        Finally
            ' Finally runs on both the return path and the throw path, so the connection is
            ' released either way.
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function


    ''Function to check Prescription is Done or not
    Public Function DischargePrescriptionEntryCheck(IpNo As String, doCode As String, PgType As String) As String
        ' Returns the names of the mandatory checklists set up for the doctor's department and
        ' page type that have no IPCHECKLISTMST row for the admission, joined with ", ". It
        ' returns "" when none are configured or all are recorded, and Nothing on error.
        Dim oAppSett As New AppSettings()
        Dim oCon As New OleDb.OleDbConnection()
        Dim oCmd As New OleDb.OleDbCommand()
        Dim oDs As New DataTable()
        Dim otable As New DataTable()
        Dim orow As DataRow
        Dim orowtable As DataTable
        Dim iCnt As Integer = 0
        Dim checklistname As String = ""
        Dim oStr As String = ""

        Try
            oCon.ConnectionString = oAppSett.GetConnectionString()
            oCon.Open()
            sClinicalUser = oAppSett.GetClinicalUser()
            oCmd.Connection = oCon
            ' This query goes from the doctor to their speciality, then to that speciality's
            ' department, then to the department's mandatory checklist codes and their names.
            oStr = "select DEPTDYNmandat.DDC_CKCODE,CHECKLISTMASTER.CKL_NAME"
            oStr += " from  DEPTDYNmandat,SPECIALITY,DOCTOR,CHECKLISTMASTER"
            oStr += " where DOCTOR.SP_CODE=SPECIALITY.SP_CODE"
            oStr += " AND DEPTDYNmandat.DDC_DPCODE=SPECIALITY.DP_CODE "
            oStr += " AND DEPTDYNmandat.DDC_CKCODE=CHECKLISTMASTER.CK_CODE "
            oStr += " AND DOCTOR.DO_CODE=?"
            oStr += " AND DDC_TYPE=? "

            oCmd.CommandText = oStr
            ' OleDb binds by position, so doCode must be added before PgType to match DO_CODE then
            ' DDC_TYPE.
            oCmd.Parameters.AddWithValue("?", If(doCode, ""))
            oCmd.Parameters.AddWithValue("?", If(PgType, ""))
            Using odr As OleDbDataReader = oCmd.ExecuteReader()
                oDs.Load(odr)
            End Using

            If oDs.Rows.Count > 0 Then

                ' One extra query runs for each configured checklist, reusing the same command
                ' object.
                For Each orow In oDs.Rows

                    orowtable = New DataTable()

                    oStr = "    SELECT IPCHECKLISTMST.ICN_SLNO,  "
                    oStr += "       IPCHECKLISTMST.PT_NO,  "
                    oStr += "       IPCHECKLISTMST.IP_NO ,  "
                    oStr += "       IPCHECKLISTMST.CK_CODE,  "
                    oStr += "       IPCHECKLISTMST.ICD_ENTDATE,  "
                    oStr += "       IPCHECKLISTMST.ICC_USCODE,  "
                    oStr += "       IPCHECKLISTMST.ICD_EDTDATE,  "
                    oStr += "       IPCHECKLISTMST.VSC_SLNO "
                    oStr += "  FROM IPCHECKLISTMST "
                    oStr += "  WHERE IPCHECKLISTMST.IP_NO=? "
                    oStr += "   AND IPCHECKLISTMST.CK_CODE=? "

                    oCmd.CommandText = oStr
                    ' The command still holds the two parameters from the first query. Clearing
                    ' them first leaves exactly IpNo and the checklist code for the two
                    ' placeholders.
                    oCmd.Parameters.Clear()
                    oCmd.Parameters.AddWithValue("?", If(IpNo, ""))
                    oCmd.Parameters.AddWithValue("?", orow("DDC_CKCODE"))

                    Using odr As OleDbDataReader = oCmd.ExecuteReader()
                        orowtable.Load(odr)
                    End Using

                    ' A missing checklist name is appended to the list. For example, with Vitals,
                    ' Consent and Summary configured and only Consent recorded, the result is
                    ' "Vitals, Summary".
                    If orowtable.Rows.Count = 0 Then
                        If checklistname.Trim.Length = 0 Then
                            checklistname = orow("CKL_NAME")
                        Else
                            checklistname = checklistname + ", " & orow("CKL_NAME")
                        End If
                    End If


                Next

            Else
                Return ""
            End If


            Return checklistname

        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On error the caller receives Nothing, which is distinct from the "" returned when
            ' nothing is outstanding.
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function


    ''Function to check Receipt is Billed or not
    Public Function CheckPrescBilled(PatientNo As String, DoCode As String, vscSlno As String) As DataTable


        ' Returns one row per drug-request detail for this patient, doctor and visit in module
        ' 'PO' whose mark is 'Y'. An empty table means none are marked, and Nothing means the
        ' query failed.
        Dim oAppSett As New AppSettings()
        Dim oCon As New OleDb.OleDbConnection()
        Dim oCmd As New OleDb.OleDbCommand()
        Dim oDs As New DataTable()
        Dim OPConsulationType As String = ""
        Dim oStr As String = ""

        Dim oIpPrescDAL As New IPPrescriptionDAL

        Try
            oCon.ConnectionString = oAppSett.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon
            OPConsulationType = oAppSett.GetClinicalUser()

            ' NVL treats a null mark as 'N', so only an explicit 'Y' counts. Each matching detail
            ' line adds a row, so the count can exceed one.
            oStr = "SELECT   NVL(DRC_MARK,'N') DRC_MARK FROM PATDRGREQMST,PATDRGREQDET WHERE PATDRGREQMST.DR_SLNO=PATDRGREQDET.DR_SLNO AND PT_NO=? AND " _
                 & "DO_CODE=? AND VSC_SLNO=? AND NVL(DRC_MARK,'N')='Y'  AND PATDRGREQMST.DRC_MODULE='PO'"
            oCmd.CommandText = oStr
            ' The binding order must follow the placeholders: PT_NO, then DO_CODE, then VSC_SLNO.
            oCmd.Parameters.AddWithValue("?", If(PatientNo, ""))
            oCmd.Parameters.AddWithValue("?", If(DoCode, ""))
            oCmd.Parameters.AddWithValue("?", If(vscSlno, ""))
            Using odr As OleDbDataReader = oCmd.ExecuteReader()
                oDs.Load(odr)
            End Using

            Return oDs
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

#End Region

#Region "ER Medicine Handle"


    ''' <summary>
    ''' Lists the patient's consultations that have ER medicine rows or ER physician assessment
    ''' rows, with the doctor name in initial capitals and the newest visit date first. It returns
    ''' Nothing on error.
    ''' </summary>
    Public Function CheckERforPR(PatientNo As String) As DataTable
        '   Get the connection string from web.config 
        Dim oAppSett As New AppSettings()
        Dim oCon As New OleDb.OleDbConnection()
        Dim oCmd As New OleDb.OleDbCommand()
        Dim oDs As New DataTable()
        Dim OPConsulationType As String = ""
        Dim oStr As String = ""
        Try
            oCon.ConnectionString = oAppSett.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon

            OPConsulationType = oAppSett.GetClinicalUser()


            ' The UNION ALL is wrapped in an outer select so that one ORDER BY sorts the combined
            ' rows. DISTINCT applies within each branch only, so a consultation found in both
            ' sources appears once from each.
            oStr = "  select * from("

            oStr += "SELECT  distinct  C.OPN_KEY, "
            oStr += "         C.VSC_SLNO,  C.VSD_DATE, "
            oStr += "         INITCAP (DOCTOR.DOC_NAME) DoctorName, "
            oStr += "         C.pt_NO "
            ' The clinical user text prefixes both the ER table and the consultation table, in
            ' this branch and in the next.
            oStr += "    FROM " & OPConsulationType & "ERMEDICINE E, DOCTOR, " _
                 & OPConsulationType & "OPPATIENTCONSULT C "
            oStr += "   WHERE   E.OPN_KEY = C.OPN_KEY  "
            oStr += "         AND C.DO_CODE = doctor.do_code "
            oStr += "         AND C.PT_NO = ? "
            oStr += " UNION ALL  "
            oStr += "  SELECT distinct  C.OPN_KEY, "
            oStr += "         C.VSC_SLNO,  C.VSD_DATE, "
            oStr += "         INITCAP (DOCTOR.DOC_NAME) DoctorName, "
            oStr += "         C.pt_NO "
            oStr += "    FROM  " & OPConsulationType & "ER_PHYASSMAST P, DOCTOR, " _
                 & OPConsulationType & "OPPATIENTCONSULT C "
            oStr += "   WHERE   P.OPN_KEY = C.OPN_KEY  "
            oStr += "         AND C.DO_CODE = doctor.do_code "
            oStr += "         AND C.PT_NO = ?"
            oStr += "   ) ORDER BY  VSD_DATE DESC"

            oCmd.CommandText = oStr
            ' There is one placeholder per union branch, so the same patient number is bound
            ' twice, in order.
            oCmd.Parameters.AddWithValue("?", If(PatientNo, ""))
            oCmd.Parameters.AddWithValue("?", If(PatientNo, ""))


            Using oDr As OleDbDataReader = oCmd.ExecuteReader
                oDs.Load(oDr)

            End Using

            Return oDs

        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the ER medication orders for one patient and consultation key, then copies them into a
    ''' fixed-column table with a running serial number and set flags. On failure it logs and throws
    ''' a wrapped exception.
    ''' </summary>
    Public Function LoadERMedforPR(Ptno As String, VSD_date As String, opn_key As String) As DataTable
        '   Get the connection string from web.config 
        Dim oAppSett As New AppSettings()
        Dim oCon As New OracleClient.OracleConnection()
        Dim oCmd As New OracleClient.OracleCommand()
        Dim oDs As New DataTable()
        Dim oNewDt As New DataTable
        Dim iSerialNumber As Integer = 0
        Dim oStr As String = ""

        Try
            ' This method uses the Oracle client and GetConnectionStringForFunc instead of the
            ' OleDb connection string, so its parameters are named with a colon prefix.
            oCon.ConnectionString = oAppSett.GetConnectionStringForFunc
            oCon.Open()
            sClinicalUser = oAppSett.GetClinicalUser()
            oCmd.Connection = oCon

            oStr = "    SELECT A.VSN_ORDER SLNO,  "
            oStr += "         A.EDT_DATE EDITTIME, "
            oStr += "         A.VSC_MEDICINE GENERICNAME,  "
            oStr += "         A.CM_CODE GENERICCODE,  "
            oStr += "         A.BRAND_NAME MEDICINENAME,  "
            oStr += "         A.IT_CODE ITEMCODE,  "
            oStr += "         A.VSN_QTY DOSAGE,  "
            oStr += "         D.MR_DESC ROUTE,  "
            oStr += "         A.MR_CODE ROUTECODE,  "
            oStr += "         A.REMARKS REMARKS,  "
            oStr += "         A.VSC_SLNO,NVL(E.ITC_DRGCODE,'') MEDICINEDRUGCODE,  "
            oStr += "         D.ROA_CODE ROA_CODE,  "
            oStr += "         A.VSC_MEDICINE || ' (' || A.BRAND_NAME || ')' FULLMEDICINENAME , "
            ' The order date and time are turned into text in SQL, as dd/mm/yyyy and a 12-hour
            ' clock with AM/PM, before reaching the table.
            oStr += "         A.US_CODE US_CODE, F.USC_NAME USERNAME,  A.ORDERBY,G.DOC_NAME ORDEREDDOC, A.CHECKEDBY, A.GIVENBY, A.GIVENTIME, TO_CHAR(A.EMD_DATE,'dd/mm/yyyy') As OrderDate, TO_CHAR(A.EMD_TIME,'hh12:mi AM') As OrderTime, A.MH_CODE Mhcode "
            oStr += "    FROM  " & sClinicalUser & "ERMEDICINE A,  "
            oStr += "         MEDROUTE D,  "
            oStr += "         MEDDESC E, USERS F , DOCTOR G "
            oStr += "   WHERE      A.PT_NO = :ptno"
            oStr += " AND A.OPN_KEY=:opnkey"
            oStr += "         AND A.CM_CODE = E.CM_CODE(+)  "
            oStr += "         AND A.IT_CODE = E.IT_CODE(+)  "
            oStr += "         AND A.MR_CODE = D.MR_CODE(+)  "
            oStr += "         AND A.US_CODE = F.US_CODE(+) "
            oStr += "         AND A.ORDERBY = G.DO_CODE(+) "
            oStr += "ORDER BY A.VSN_ORDER  "

            oCmd.CommandText = oStr
            ' An empty or Nothing value is bound as DBNull. A comparison such as A.PT_NO = NULL is
            ' never true, so the result is an empty table rather than every row.
            oCmd.Parameters.Add("ptno", OracleClient.OracleType.VarChar).Value = If(String.IsNullOrEmpty(Ptno), CObj(DBNull.Value), Ptno)
            oCmd.Parameters.Add("opnkey", OracleClient.OracleType.VarChar).Value = If(String.IsNullOrEmpty(opn_key), CObj(DBNull.Value), opn_key)


            Using oDr As OracleClient.OracleDataReader = oCmd.ExecuteReader
                oDs.Load(oDr)

            End Using


            'TO make Special structure
            oNewDt.Columns.Add("Slno")
            ' Columns added with only a name are String typed, so Slno, Dosage and the flags are
            ' all stored as text.
            oNewDt.Columns.Add("EditTime")
            oNewDt.Columns.Add("GenericName")
            oNewDt.Columns.Add("GenericCode")
            oNewDt.Columns.Add("MedicineName")
            oNewDt.Columns.Add("ItemCode")
            oNewDt.Columns.Add("Dosage")
            oNewDt.Columns.Add("Route")
            oNewDt.Columns.Add("RouteCode")
            oNewDt.Columns.Add("Remarks")
            oNewDt.Columns.Add("VSC_SLNO")
            oNewDt.Columns.Add("MedicineDrugCode")
            oNewDt.Columns.Add("ROA_CODE")
            oNewDt.Columns.Add("FullMedicineName")
            oNewDt.Columns.Add("Saved")
            oNewDt.Columns.Add("Removed")
            oNewDt.Columns.Add("UserCode")
            oNewDt.Columns.Add("UserName")
            oNewDt.Columns.Add("ItemSlno")
            oNewDt.Columns.Add("OrderBy")
            oNewDt.Columns.Add("OrderedDoc")
            oNewDt.Columns.Add("CheckedBy")
            oNewDt.Columns.Add("GivenBy")
            oNewDt.Columns.Add("GivenTime")
            oNewDt.Columns.Add("OrderDate")
            oNewDt.Columns.Add("OrderTime")
            oNewDt.Columns.Add("Mhcode")

            For Each orow As DataRow In oDs.Rows

                Dim nr As DataRow = oNewDt.NewRow

                ' The serial restarts at 1 on each call and follows VSN_ORDER, while the original
                ' order value is kept in ItemSlno. For example, orders 3, 5 and 9 get Slno 1, 2
                ' and 3 and ItemSlno 3, 5 and 9.
                iSerialNumber += 1

                nr("Slno") = iSerialNumber
                ' Names such as "GenericName" find the upper-case SQL aliases because a DataTable
                ' column lookup falls back to a case-insensitive match.
                nr("EditTime") = orow("EDITTIME")
                nr("GenericName") = orow("GenericName")
                nr("GenericCode") = orow("GenericCode")
                nr("MedicineName") = orow("MedicineName")
                nr("ItemCode") = orow("ItemCode")
                ' A null dosage becomes an empty string. Otherwise Val keeps the leading numeric
                ' part, so "2.5" gives 2.5 and "10 ml" gives 10.
                If IsDBNull(orow("Dosage")) Then
                    nr("Dosage") = ""
                Else
                    nr("Dosage") = Val(orow("Dosage"))
                End If
                nr("Route") = orow("Route")
                nr("RouteCode") = orow("RouteCode")
                nr("Remarks") = orow("Remarks")
                nr("VSC_SLNO") = orow("VSC_SLNO")
                nr("MedicineDrugCode") = orow("MedicineDrugCode")
                nr("ROA_CODE") = orow("ROA_CODE")
                nr("FullMedicineName") = orow("FullMedicineName")
                ' Every row loaded here gets Saved 1 and Removed 0.
                nr("Saved") = 1
                nr("Removed") = 0
                nr("UserCode") = orow("US_CODE")
                nr("UserName") = orow("USERNAME")
                nr("ItemSlno") = orow("Slno")
                nr("OrderBy") = orow("ORDERBY")
                nr("OrderedDoc") = orow("ORDEREDDOC")
                nr("CheckedBy") = orow("CHECKEDBY")
                nr("GivenBy") = orow("GIVENBY")
                nr("GivenTime") = orow("GIVENTIME")
                nr("OrderDate") = orow("OrderDate")
                nr("OrderTime") = orow("OrderTime")
                nr("Mhcode") = orow("Mhcode")

                oNewDt.Rows.Add(nr)
            Next

            ' The connection is closed before returning, and Finally still disposes it.
            oCon.Close()
            Return oNewDt
        Catch ex As Exception

            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load LoadERMedications", ex)

        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try

    End Function

#End Region

    ''Function to Check Previous Medications for Prescription copy
    Public Function CheckPreviousMedicines(PT_NO As String, FDate As Date, TDate As Date, Optional OpnKey As Long = 0) As DataTable
        '   Get the connection string from web.config 
        Dim oAppSett As New AppSettings()
        ' Returns the patient's outpatient prescription lines from consultations with visit dates
        ' in the range, newest first. Each line is tagged 'OP' and carries the doctor name and the
        ' hospital description. On failure it logs and throws a wrapped exception.
        Dim oCon As New OleDb.OleDbConnection()
        Dim oCmd As New OleDb.OleDbCommand()
        Dim oDs As New DataTable()
        Dim oNewDt As New DataTable
        Dim iSerialNumber As Integer = 0
        Dim oStr As String = ""

        Try
            oCon.ConnectionString = oAppSett.GetConnectionString
            oCon.Open()
            sClinicalUser = oAppSett.GetClinicalUser()
            oCmd.Connection = oCon

            oStr = "        SELECT "
            oStr += "         'OP' MOD,"
            oStr += " G.VSD_DATE OrderDate,"
            oStr += " A.VSN_ORDER Slno,"
            oStr += " A.VSC_MEDICINE GenericName,"
            oStr += " A.CM_CODE GenericCode,"
            oStr += " A.BRAND_NAME MedicineName,"
            oStr += " A.IT_CODE ItemCode,"
            oStr += " A.VSN_DAYS Period,"
            oStr += " A.VSN_NUMBER Total_Qty,"
            oStr += " A.opn_key opnKey,"
            oStr += " nvl(A.PERIOD_TYPE,'D') PeriodType,"
            ' Unlike the template query, this DECODE also maps 'T' to 'To be continued'. Null and
            ' unknown codes still read as 'Days'.
            oStr += " Decode(A.PERIOD_TYPE,'H','Hours','D','Days','W','Weeks','M','Months','Y','Years','T','To be continued','Days') PeriodTypeDesc,"
            ' ExternalMedicine is 'Y' exactly when the line carries an external medicine code.
            oStr += " decode(A.EMN_CODE,NULL,'N','Y') ExternalMedicine,"
            oStr += "         A.EMN_CODE ExternalMedicineCode,"
            oStr += "         H.Doc_Name,MH.MHC_DESC"
            oStr += "         FROM"
            oStr += " " & sClinicalUser & "opmedicinepresc A,"
            oStr += " EXTMEDICINE F,"
            oStr += " " & sClinicalUser & "oppatientconsult G,"
            oStr += " doctor H, multihospital MH"
            oStr += " where A.opn_key =G.OPN_KEY  "

            ' The default OpnKey of 0 applies no key limit. Any other value keeps only
            ' consultations whose key is smaller.
            If OpnKey <> 0 Then
                oStr += " AND G.OPN_KEY<'" & OpnKey & "' "
            End If
            ' The range covers whole days, from FDate at 00:00:00 to TDate at 23:59:59, because
            ' .Date drops the time parts. The invariant culture keeps the text in dd/MM/yyyy to
            ' match the TO_DATE mask. If FDate is later than TDate, BETWEEN matches nothing.
            oStr += " AND G.VSD_DATE BETWEEN TO_DATE('" + FDate.Date.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) + " 00:00:00','dd/MM/yyyy hh24:mi:ss')   "
            oStr += " AND TO_DATE('" + TDate.Date.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss')   "
            oStr += " AND G.PT_NO=? "
            oStr += " AND G.do_code = H.Do_code"
            ' EXTMEDICINE is outer-joined, but doctor and multihospital are inner joins, so a line
            ' whose hospital code has no multihospital row is left out.
            oStr += " AND A.EMN_CODE = F.EMN_CODE(+)  AND MH.MH_CODE=A.OPC_MHCODE"
            oStr += "         ORDER BY"
            oStr += "         G.VSD_DATE DESC"

            oCmd.CommandText = oStr
            ' The single placeholder is the patient number; the dates and key are already written
            ' into the SQL text.
            oCmd.Parameters.AddWithValue("?", If(PT_NO, ""))
            Using oDr As OleDbDataReader = oCmd.ExecuteReader
                oDs.Load(oDr)
            End Using

            oCon.Close()

            Return oDs

        Catch ex As Exception

            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load CheckPreviousMedicines", ex)

        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try

    End Function

End Class
