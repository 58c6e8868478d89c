' Builds a list of a patient's earlier medicine orders for a prescription screen. It returns the
' list as a DataTable with a fixed set of columns. First it reads two flags from clinicalparam and
' finds the newest qualifying consult entry date for the patient and doctor. It then loads that
' visit's medicine lines from the inpatient tables, or from the outpatient tables as a fallback.
' Finally, it copies each line into the output table and adds the pharmacy request state and a
' favourite flag, using one more query per line. All queries share one connection and one
' OracleCommand whose text and parameters are replaced before each run.
Imports Cylaza.Sysatro.CAS.CoreIP
Imports System.Web
Imports System.Web.HttpContext
Imports System.Data.OracleClient
Imports System
Imports System.Globalization

Partial Public Class IPPrescriptionDAL

    ''' <summary>
    ''' OpnKey = 0 and IPNo = "0" both mean "no restriction". stoppedMed changes the filters in the
    ''' first lookup (only when OpnKey is 0) and in the inpatient detail query (always). Do_Code
    ''' limits only the first lookup and the favourite check; the detail queries filter on PT_NO
    ''' alone. The returned table always has its columns defined, even when no prior prescription is
    ''' found. It then has zero rows. Any failure is logged and rethrown wrapped in a new Exception.
    ''' </summary>
    Public Function LoadPreviousPrescription(ByVal PT_NO As String, ByVal Do_Code As String, Optional ByVal OpnKey As Long = 0, Optional ByVal IPNo As String = "0", Optional ByVal stoppedMed As Boolean = False) As DataTable
        Dim objTranscation As OracleTransaction
        Dim appSetting As New AppSettings
        Dim Query As String
        Dim myreader As OracleDataReader
        ' NewDataTable takes whatever column shape the chosen detail query returns. TotalDataTable
        ' is the fixed output shape that callers receive, filled row by row from NewDataTable.
        Dim NewDataTable As DataTable = New DataTable()
        Dim TotalDataTable As DataTable = New DataTable()
        Dim RowDatarow As DataRow
        Dim RowDatarowTemp As DataRow
        Dim QueryStr As String
        Dim myreaderCategory As OracleDataReader
        Dim OpnRemoved As String
        Dim dbCommand As OracleCommand = New OracleCommand
        Dim orcl As OracleConnection = New OracleConnection
        Dim Category As String = ""
        Dim OpnKeys As String = ""
        Dim LastVisitDate As Date
        Dim ShowDeletedMedicine As String = ""
        Dim LastStatusDescription As String = ""
        Dim GetClinicalPrescriptionDate As String = ""
        Dim str1 As String = ""
        Dim objDb As New ClassDbFunctions

        Try
            ' sClinicalUser belongs to the class rather than this method and is reset on every
            ' call. Its value is pasted directly in front of table names, so it carries whatever
            ' schema prefix the queries need.
            orcl.ConnectionString = appSetting.GetConnectionStringForFunc
            orcl.Open()
            sClinicalUser = appSetting.GetClinicalUser
            dbCommand.Connection = orcl
            Dim AutoChangeTimeFreq As String = ""
            QueryStr = ""
            ' The session's HoCode selects the clinicalparam row. nvl turns a null flag into 'N'.
            ' If no row matches, ExecuteScalar gives Nothing and the "& """ makes str1 an empty
            ' string. An empty str1 is not "N", so it takes the same branches as a 'Y' flag below.
            GetClinicalPrescriptionDate = "Select nvl(CPC_AUTODRUGSCHEDULE,'N') CPC_AUTODRUGSCHEDULE from " & sClinicalUser & "clinicalparam where MH_CODE=:HoCode"
            dbCommand.CommandText = GetClinicalPrescriptionDate
            dbCommand.Parameters.Clear()
            ' HttpContext.Current and its Session must be available, so this method only works
            ' inside a web request that has session state.
            dbCommand.Parameters.AddWithValue("HoCode", "" & HttpContext.Current.Session("HoCode"))
            str1 = dbCommand.ExecuteScalar() & ""

            ' Oracle assigns rownum before ORDER BY at the same level. The sort is therefore done
            ' in the inner subquery, and the outer "rownum=1" keeps the newest ENT_DATE row.
            ' Without the nesting, an arbitrary row would be kept.
            GetClinicalPrescriptionDate = " Select LastMedDate,Type,ID, rownum from ( "
            GetClinicalPrescriptionDate = GetClinicalPrescriptionDate & "Select LastMedDate,Type,ID from "
            GetClinicalPrescriptionDate = GetClinicalPrescriptionDate & "( "
            GetClinicalPrescriptionDate = GetClinicalPrescriptionDate & " Select ENT_DATE LastMedDate,'IP' Type,to_char(A.OPN_KEY) ID from " + sClinicalUser + "Ippatientconsult A," & sClinicalUser & "Ipmedicinepresc  B where A.OPN_KEY=B.OPN_KEY and A.pt_no=:PtNo and A.Do_Code=:DoCode and A.ENT_DATE is not  null "
            ' With a current consult key, the search covers earlier consults plus lines on the
            ' same consult whose imc_status is 'N'. For example, OpnKey 500 matches key 499, and
            ' it matches key 500 only where the status is 'N'. The key is written into the SQL
            ' text as a number literal.
            If OpnKey > 0 Then
                GetClinicalPrescriptionDate = GetClinicalPrescriptionDate & " and (A.OPN_KEY<" & OpnKey & " or (A.opn_key=" & OpnKey & " and nvl(imc_status,'Y')='N'))"
            Else
                ' When looking for stopped medicines, a line qualifies if it is marked 'N' or has
                ' ADV_STATUS 1. The end-date test is added only when the auto-schedule flag str1
                ' is exactly "N". With the flag set, or missing (empty), a passed end date alone
                ' does not qualify a line.
                If stoppedMed Then
                    If str1 = "N" Then
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate & " AND( NVL(imc_status,'Y')='N' or IMD_PRESCENDDATE  <=sysdate or nvl(B.ADV_STATUS,0)=1)"
                    Else
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate & " AND( NVL(imc_status,'Y')='N'  or nvl(B.ADV_STATUS,0)=1)"
                    End If

                Else
                    ' In the normal case, a line qualifies if it is marked 'N' or its end date is
                    ' now or earlier. ADV_STATUS is not considered here.
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate & " AND( NVL(imc_status,'Y')='N' or IMD_PRESCENDDATE  <=sysdate)"
                End If


            End If
            GetClinicalPrescriptionDate = GetClinicalPrescriptionDate & ") order by LastMedDate desc "
            GetClinicalPrescriptionDate = GetClinicalPrescriptionDate & ") where rownum=1 "
            dbCommand.CommandText = GetClinicalPrescriptionDate
            dbCommand.Parameters.Clear()
            ' If() binds an empty string instead of Nothing, so the parameter always has a value.
            dbCommand.Parameters.AddWithValue("PtNo", If(PT_NO, ""))
            dbCommand.Parameters.AddWithValue("DoCode", If(Do_Code, ""))
            ' Only the first row is read. If there are no rows, OpnKeys stays empty and
            ' LastVisitDate keeps its default. The whole detail section is then skipped, and the
            ' method returns the empty, column-only table.
            myreader = dbCommand.ExecuteReader()
            Using (myreader)
                If myreader.HasRows Then
                    myreader.Read()
                    ' ENT_DATE is filtered to non-null in the query, so assigning it to a Date
                    ' does not meet DBNull. The ID column is converted with to_char, so it arrives
                    ' as text.
                    LastVisitDate = myreader.GetValue(0)
                    LastStatusDescription = myreader.GetValue(1)
                    OpnKeys = myreader.GetValue(2)
                End If
            End Using

            If OpnKeys.Length > 0 Then
                ' This branch is taken only when the Type read back is 'OP'. It then reads
                ' outpatient medicine lines from the consult dated on LastVisitDate's day.
                If LastStatusDescription = "OP" Then
                    ' PrescDate is built from LastVisitDate in .NET and passed through
                    ' to_date/to_char, so every row carries the same text. The .NET format
                    ' "hh:mm:ss tt" in the invariant culture matches Oracle's "hh:mi:ss AM". For
                    ' example, 14:05:09 becomes "02:05:09 PM" on both sides. Changing either mask
                    ' alone makes to_date fail.
                    GetClinicalPrescriptionDate = "  Select 'OP' Mod, to_char(to_date('" & LastVisitDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),'dd/MM/yyyy hh:mi:ss AM') PrescDate, A.VSN_ORDER Slno,A.VSC_MEDICINE GenericName, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.CM_CODE GenericCode,A.BRAND_NAME MedicineName,A.VSC_SLNO visitNo,A.OPN_KEY, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.IT_CODE ItemCode, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.VSC_STRENGTH Strength, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.VSN_QTY Dosage, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " C.UNC_ALIAS UOM, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " C.UN_CODE UOMCode, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " nvl(B.DSC_ALIAS,A.INSULINDOSAGE) Frequency, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.DS_CODE FrequencyCode, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " D.MR_DESC Route, "
                    ' Billed is 1 only when BMC_SLNO is exactly 1; null and other values give 0.
                    ' The copy loop does not use this column; it sets Billed from the pharmacy
                    ' request lookup instead.
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  decode(nvl(A.BMC_SLNO,0),1,1,0) Billed,"
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.mr_code  RouteCode, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.REMARKS Remarks,A.RM_CODE ,"
                    ' Outpatient rows get fixed values for Status ('2'), Saved, IMC_STATUS ('Y')
                    ' and the discontinuation columns. They use the same column names as the
                    ' inpatient query, so the copy loop can read either shape by name.
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " '2' Status, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " '1' Saved,"
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " B.FM_Code FM_CODE, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.VSN_DAYS Period, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "    A.vsc_catg catgalias,"
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " E.ITC_CAT_TYPE Catagory, DECODE(NVL(E.ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.VSN_NUMBER Total_Qty, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " nvl(A.PERIOD_TYPE,'D') PeriodType, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " nvl(B.DSC_AUTOFREQTIMECHANGE,'N') AutoTimeChange, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "         nvl(B.QTY,0) changeqty , "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " Decode(A.PERIOD_TYPE,'H','Hours','D','Days','W','Weeks','M','Months','Y','Years','Days') PeriodTypeDesc, "
                    ' MRP per unit depends on itc_mrptype. 'N' keeps the full MRP, 'B' divides by
                    ' strip and pack, and any other value divides by strip only. For example, with
                    ' MRP 120, strip 10 and pack 2: 'N' gives 120, 'B' gives 6 and others give 12.
                    ' A null strip or pack counts as 1, and a missing Meddesc row yields 0.
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  Decode(E.itc_mrptype,'N',nvl(E.ITN_MRP,0),'B', round(nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1)/ nvl(E.itn_pack,1),4), round(nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1),4) ) MRP, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  decode(A.EMN_CODE,null,'N','Y') ExternalMedicine, A.EMN_CODE ExternalMedicineCode,"
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "         A.OMN_MULTIDOSQTY multidosageqty, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "         decode(nvl(A.OMC_MULTIDOSMARK,'N'),'Y','true','false') MultipleFreq, "
                    ' This outpatient query has no Time, Mark or SendRequest columns. The copy
                    ' loop avoids reading Time and SendRequest from rows whose Mod is 'OP'.
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "         A.OMC_MULTIDOSAGE MultiDosage ,doctor.doc_name doctorname,M.Cmc_Controlleddrug ControlledDrug,E.ITC_STATUS INTMEDSTATUS,'Y' IMC_STATUS,null IMD_PRESCENDDATE, null IMD_PRESCSTARTDATE,'' RemoveReason, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " '' IMC_DISCONTINUEDREASON, '' IMC_DISCONTINUEDBY,'' IMD_DISCONTINUEDDATE "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " , decode(B.DSC_ONETIMEONLY,'Y','True','False') OnceOnly "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " ,initcap( nvl(U.USC_REALNAME,U.USC_NAME )) USERNAME,F.vsd_date MedDate  "
                    ' The (+) markers are Oracle outer joins. Dosage, unit, route, item, generic
                    ' and user lookups may be missing and then leave their columns null. The
                    ' consult and Doctor joins are inner, so a line needs a consult whose doctor
                    ' exists.
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  from " & sClinicalUser & "opmedicinepresc A," & sClinicalUser & "DosageMast B,uom C,MedRoute D,Meddesc E,  "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " " & sClinicalUser & " oppatientconsult F,Doctor,medgencomb M "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " ,USERS U "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " where"
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  A.DS_CODE=B.DS_CODE (+) "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.UN_CODE=C.UN_CODE(+) "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.MR_CODE=D.MR_CODE(+)  "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.IT_CODE=E.IT_CODE(+)  "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.CM_CODE    = M.Cm_Code(+)  "
                    ' External medicines are excluded, so ExternalMedicine is always 'N' in this
                    ' query.
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " AND A.EMN_CODE IS NULL "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  and A.opn_key=F.opn_key"
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  and  F.do_code=Doctor.do_code"
                    ' The consult date is compared for equality with midnight of LastVisitDate's
                    ' day.
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "   and F.vsd_date=to_date('" & LastVisitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.pt_no=:PtNo"
                    ' In the outpatient queries, USERNAME comes from the user who entered the line
                    ' (A.US_CODE).
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " AND A.US_CODE=U.US_CODE(+) "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " order by  A.opn_key "
                    dbCommand.CommandText = GetClinicalPrescriptionDate
                    dbCommand.Parameters.Clear()
                    dbCommand.Parameters.AddWithValue("PtNo", If(PT_NO, ""))
                    Dim OPPreviousPrescription As OracleDataReader = dbCommand.ExecuteReader()
                    Using (OPPreviousPrescription)
                        NewDataTable.Load(OPPreviousPrescription)
                    End Using

                Else
                    ShowDeletedMedicine = ""
                    ' A null flag reads as 'N'. A missing clinicalparam row gives an empty string,
                    ' and then no status filter is added at the ShowDeletedMedicine check below.
                    GetClinicalPrescriptionDate = "Select nvl(CPC_SHOWDELETEDMEDIPPRESC,'N') CPC_SHOWDELETEDMEDIPPRESC from " & sClinicalUser & "clinicalparam where MH_CODE=:HoCode"
                    dbCommand.CommandText = GetClinicalPrescriptionDate
                    dbCommand.Parameters.Clear()
                    dbCommand.Parameters.AddWithValue("HoCode", "" & HttpContext.Current.Session("HoCode"))
                    ShowDeletedMedicine = dbCommand.ExecuteScalar() & ""

                    ' The query is wrapped in "Select * from (...)" so the optional outer WHERE
                    ' can test the computed aliases DrugMark, Status and DSN_IPACTIVEPRESCDURMIN.
                    ' Oracle cannot reference select-list aliases in the WHERE of the same level.
                    GetClinicalPrescriptionDate = " Select * from (Select 'IP' Mod, to_char(A.vsd_date,'dd/MM/yyyy hh:mi:ss AM') PrescDate, A.VSN_ORDER Slno,A.VSC_MEDICINE GenericName, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.CM_CODE GenericCode,A.BRAND_NAME MedicineName,A.VSC_SLNO visitNo, A.OPN_KEY,"
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.IT_CODE ItemCode, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.VSC_STRENGTH Strength, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.VSN_QTY Dosage, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " C.UNC_ALIAS UOM, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " C.UN_CODE UOMCode, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " nvl(B.DSC_ALIAS,A.INSULINDOSAGE) Frequency, "
                    ' The Mark computed here is not copied into the output. The loop sets Mark
                    ' from whether a pharmacy request row exists.
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " decode(A.PH_SCH_GEN,'Y','True','False')Mark,"
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " decode(A.IMC_ONCEONLY,'Y','True','False')OnceOnly, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.DS_CODE FrequencyCode, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " D.MR_DESC Route, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.mr_code  RouteCode, "
                    ' Status here is the raw ADV_STATUS. The stopped-medicine outer filter tests
                    ' it through this alias.
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.ADV_STATUS as Status, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " '1' Saved,"
                    ' The start time is formatted as 12-hour text, such as "08:30 AM", and passed
                    ' through to the output Time column as is.
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  to_char( A.STARTTIME,'hh:mi AM') as Time, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.REMARKS Remarks,A.RM_CODE, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.VSN_DAYS Period, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " E.ITC_CAT_TYPE Catagory, DECODE(NVL(E.ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " B.FM_Code FM_CODE, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " nvl(B.DSC_AUTOFREQTIMECHANGE,'N') AutoTimeChange, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "         nvl(B.QTY,0) changeqty , "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.VSN_NUMBER Total_Qty, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " nvl(A.PERIOD_TYPE,'D') PeriodType, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "    A.vsc_catg catgalias,nvl(A.ONLINEYESNO,'N') SendRequest,"
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " Decode(A.PERIOD_TYPE,'H','Hours','D','Days','W','Weeks','M','Months','Y','Years','Days') PeriodTypeDesc, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  Decode(E.itc_mrptype,'N',nvl(E.ITN_MRP,0),'B', round(nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1)/ nvl(E.itn_pack,1),4), round(nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1),4) ) MRP, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  decode(A.EMN_CODE,null,'N','Y') ExternalMedicine, A.EMN_CODE ExternalMedicineCode, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "         A.IPN_MULTIDOSQTY multidosageqty, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "         decode(nvl(A.IPC_MULTIDOSMARK,'N'),'Y','true','false') MultipleFreq, "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "         A.IPC_MULTIDOSAGE MultiDosage,doctor.doc_name doctorname,M.Cmc_Controlleddrug ControlledDrug,E.ITC_STATUS INTMEDSTATUS,nvl(IMC_STATUS,'Y') IMC_STATUS,IMD_PRESCENDDATE, IMD_PRESCSTARTDATE,IMC_RemoveRem RemoveReason,  "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.IMC_DISCONTINUEDREASON, A.IMC_DISCONTINUEDBY,to_char(A.IMD_DISCONTINUEDDATE,'dd/mm/yyyy hh:mi:ss AM') IMD_DISCONTINUEDDATE "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "        ,DSN_IPACTIVEPRESCDURMIN"
                    ' DrugMark counts the doses of this item recorded as given (PTC_GIVEN 'Y'). It
                    ' matches on IT_CODE, on VSC_SLNO against IP_NO and on pdc_slno. A zero count
                    ' turns on the grace period in the stopped-medicine filter.
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "        ,(SELECT COUNT(pdc_slno) FROM patdrugiven WHERE IT_CODE =A.IT_CODE AND IP_NO  =A.VSC_SLNO AND pdc_slno = A.pdc_slno AND NVL(PTC_GIVEN,'N')='Y') DrugMark"
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " ,initcap( nvl(U.USC_REALNAME,U.USC_NAME )) USERNAME,A.vsd_date MedDate  "

                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  from " & sClinicalUser & "ipmedicinepresc A," & sClinicalUser & "DosageMast B,uom C,MedRoute D,Meddesc E,  "
                    ' EXTMEDICINE is outer-joined on EMN_CODE further down, so internal medicines
                    ' with a null EMN_CODE are kept.
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "         EXTMEDICINE F,  "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " " & sClinicalUser & " ippatientconsult G,Doctor,medgencomb M "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " ,USERS U "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " where G.opn_key  =A.opn_key"
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.DS_CODE    =B.DS_CODE (+) "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.UN_CODE    =C.UN_CODE(+) "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.MR_CODE    =D.MR_CODE(+)  "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.IT_CODE    =E.IT_CODE(+)  "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.CM_CODE    = M.Cm_Code(+)  "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and  G.do_code  =Doctor.do_code"
                    ' Without stoppedMed, the lines are limited to consults on LastVisitDate's day
                    ' (trunc ignores the time part). They must also be ended or marked 'N', and
                    ' lines with ADV_STATUS 1 are excluded. With stoppedMed, no date limit
                    ' applies, so lines from every consult of the patient can appear, narrowed
                    ' only by the outer filter.
                    If stoppedMed = False Then
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and trunc(G.vsd_date)=to_date('" & LastVisitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " AND ( IMD_PRESCENDDATE  <sysdate or NVL(imc_status,'Y')='N' ) "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and nvl(A.ADV_STATUS,0)<>1 "
                    End If
                    ' A line with no IMC_STATUS counts as 'Y' and is kept; only lines explicitly
                    ' marked otherwise are hidden.
                    If ShowDeletedMedicine = "N" Then
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " AND nvl(A.IMC_STATUS,'Y')='Y' "
                    End If
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " AND A.EMN_CODE = F.EMN_CODE(+) "
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.pt_no=:PtNo"
                    ' An IPNo of "0" means no admission filter. The :IPNo parameter is added under
                    ' the same condition, so the command never has a placeholder without a value
                    ' or a value without a placeholder.
                    If IPNo <> "0" Then
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.VSC_SLNO=:IPNo"
                    End If
                    ' In this query, USERNAME is the user recorded as discontinuing the line. The
                    ' outpatient queries use the entering user instead.
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " AND  A.IMC_DISCONTUSCODE=U.US_CODE(+)  "
                    ' The newest consult comes first, and within a consult the highest VSN_ORDER.
                    ' The copy loop renumbers Slno in this order.
                    GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " order by A.OPN_key desc, A.VSN_ORDER desc) "
                    If stoppedMed Then
                        If str1 = "N" Then
                            ' When the auto-schedule flag is exactly "N", an ended line counts as
                            ' stopped only after a grace period, and only while no dose is
                            ' recorded. The grace is DSN_IPACTIVEPRESCDURMIN minutes converted to
                            ' days. For example, 120 minutes with DrugMark 0 gives 120/1440 ≈
                            ' 0.083 days, so a line ending at 10:00 qualifies after 12:00. Once
                            ' any dose is given, the grace is 0.
                            GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " Where ( (IMD_PRESCENDDATE < sysdate - Decode(Nvl(DrugMark,0),0,(NVL(DSN_IPACTIVEPRESCDURMIN,0)/(24*60)),0)) OR NVL(imc_status,'Y') ='N' OR NVL(Status,0) =1 ) "
                        Else
                            ' With the flag set or missing, only status 'N' or ADV_STATUS 1 marks
                            ' a line as stopped, whatever its end date.
                            GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " Where (  NVL(imc_status,'Y') ='N' OR NVL(Status,0) =1 ) "
                        End If
                    End If

                    dbCommand.CommandText = GetClinicalPrescriptionDate
                    dbCommand.Parameters.Clear()
                    dbCommand.Parameters.AddWithValue("PtNo", If(PT_NO, ""))
                    If IPNo <> "0" Then
                        dbCommand.Parameters.AddWithValue("IPNo", If(IPNo, ""))
                    End If
                    Dim OPPreviousPrescription As OracleDataReader = dbCommand.ExecuteReader()
                    Using (OPPreviousPrescription)
                        NewDataTable.Load(OPPreviousPrescription)
                    End Using
                    ' If no inpatient lines qualify, the outpatient lines for the consult dated on
                    ' LastVisitDate's day are loaded instead. Those rows have Mod 'OP'.
                    If NewDataTable Is Nothing Or NewDataTable.Rows.Count = 0 Then
                        GetClinicalPrescriptionDate = "  Select 'OP' Mod, to_char(to_date('" & LastVisitDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),'dd/MM/yyyy hh:mi:ss AM') PrescDate, A.VSN_ORDER Slno,A.VSC_MEDICINE GenericName, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.CM_CODE GenericCode,A.BRAND_NAME MedicineName,A.VSC_SLNO visitNo,A.OPN_KEY, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.IT_CODE ItemCode, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.VSC_STRENGTH Strength, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.VSN_QTY Dosage, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " C.UNC_ALIAS UOM, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " C.UN_CODE UOMCode, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " nvl(B.DSC_ALIAS,A.INSULINDOSAGE) Frequency, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.DS_CODE FrequencyCode, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " D.MR_DESC Route, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.mr_code  RouteCode, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  decode(nvl(A.BMC_SLNO,0),1,1,0) Billed,"
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " '1' Saved,"
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " B.FM_Code FM_CODE, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.REMARKS Remarks,A.RM_CODE, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " '2' Status, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.VSN_DAYS Period, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " E.ITC_CAT_TYPE Catagory,  DECODE(NVL(E.ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE,"
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " A.VSN_NUMBER Total_Qty, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " nvl(B.DSC_AUTOFREQTIMECHANGE,'N') AutoTimeChange,nvl(B.QTY,0) changeqty, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " nvl(A.PERIOD_TYPE,'D') PeriodType, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "    A.vsc_catg catgalias,"
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " Decode(A.PERIOD_TYPE,'H','Hours','D','Days','W','Weeks','M','Months','Y','Years','Days') PeriodTypeDesc, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  Decode(E.itc_mrptype,'N',nvl(E.ITN_MRP,0),'B', round(nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1)/ nvl(E.itn_pack,1),4), round(nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1),4) ) MRP, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  decode(A.EMN_CODE,null,'N','Y') ExternalMedicine , A.EMN_CODE ExternalMedicineCode,"
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "         A.OMN_MULTIDOSQTY multidosageqty, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "         decode(nvl(A.OMC_MULTIDOSMARK,'N'),'Y','true','false') MultipleFreq, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "         A.OMC_MULTIDOSAGE MultiDosage,doctor.doc_name,M.Cmc_Controlleddrug ControlledDrug,E.ITC_STATUS INTMEDSTATUS,'Y' IMC_STATUS,null IMD_PRESCENDDATE, null IMD_PRESCSTARTDATE,'' RemoveReason,  "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " '' IMC_DISCONTINUEDREASON, '' IMC_DISCONTINUEDBY,'' IMD_DISCONTINUEDDATE "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " , decode(B.DSC_ONETIMEONLY,'Y','True','False') OnceOnly "
                        ' In this query, doc_name is left without an alias and doctorname is read
                        ' again from the joined doctor, so rows loaded here carry the doctor name.
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " ,initcap( nvl(U.USC_REALNAME,U.USC_NAME )) USERNAME,F.vsd_date MedDate,doctor.doc_name doctorname  "
                        ' This fallback has the same outpatient shape as the first 'OP' branch. It
                        ' likewise excludes external medicines and filters by patient, not by
                        ' doctor.
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  from " & sClinicalUser & "opmedicinepresc A," & sClinicalUser & "DosageMast B,uom C,MedRoute D,Meddesc E, "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " " & sClinicalUser & " oppatientconsult F,Doctor,medgencomb M "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " ,USERS U  "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " where "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  A.DS_CODE=B.DS_CODE (+) "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.UN_CODE=C.UN_CODE(+) "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.MR_CODE=D.MR_CODE(+)  "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.IT_CODE=E.IT_CODE(+)  "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.CM_CODE   = M.Cm_Code(+)  "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " AND A.EMN_CODE IS NULL "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  and A.opn_key=F.opn_key"
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "  and  F.do_code=Doctor.do_code"
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + "   and F.vsd_date=to_date('" & LastVisitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " and A.pt_no=:PtNo"
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " AND A.US_CODE=U.US_CODE(+)  "
                        GetClinicalPrescriptionDate = GetClinicalPrescriptionDate + " order by  A.opn_key "
                        dbCommand.CommandText = GetClinicalPrescriptionDate
                        dbCommand.Parameters.Clear()
                        dbCommand.Parameters.AddWithValue("PtNo", If(PT_NO, ""))
                        NewDataTable.Clear()
                        ' Reset removes the columns created by the inpatient load, so Load
                        ' rebuilds the table with only this query's columns. The copy loop then
                        ' reads a table shaped purely by the outpatient query.
                        NewDataTable.Reset()
                        Dim OPPreviousPrescriptionRetry As OracleDataReader = dbCommand.ExecuteReader()
                        Using (OPPreviousPrescriptionRetry)
                            NewDataTable.Load(OPPreviousPrescriptionRetry)
                        End Using
                    End If

                End If
            End If

            ' Columns added by name alone are typed as String, so values like Slno and Billed are
            ' stored as text. TotalValue is the only Double column. Callers see exactly this
            ' column set whichever query filled NewDataTable.
            TotalDataTable.Columns.Add("Mod")
            TotalDataTable.Columns.Add("Slno")
            TotalDataTable.Columns.Add("GenericName")
            TotalDataTable.Columns.Add("GenericCode")
            TotalDataTable.Columns.Add("MedicineName")
            TotalDataTable.Columns.Add("Catagory")
            TotalDataTable.Columns.Add("visitNo")
            TotalDataTable.Columns.Add("ItemCode")
            TotalDataTable.Columns.Add("Strength")
            TotalDataTable.Columns.Add("Dosage")
            TotalDataTable.Columns.Add("UOM")
            TotalDataTable.Columns.Add("UOMCode")
            TotalDataTable.Columns.Add("Frequency")
            TotalDataTable.Columns.Add("FrequencyCode")
            TotalDataTable.Columns.Add("FM_CODE")
            TotalDataTable.Columns.Add("Route")
            TotalDataTable.Columns.Add("RouteCode")
            TotalDataTable.Columns.Add("Time")
            TotalDataTable.Columns.Add("Remarks")
            TotalDataTable.Columns.Add("RMCode")
            TotalDataTable.Columns.Add("Period")
            TotalDataTable.Columns.Add("Total_Qty")
            TotalDataTable.Columns.Add("Status")
            TotalDataTable.Columns.Add("PeriodType")
            TotalDataTable.Columns.Add("PeriodTypeDesc")
            TotalDataTable.Columns.Add("Billed")
            ' Cancelled is set (to 0) only when no pharmacy request row exists; otherwise it stays
            ' DBNull.
            TotalDataTable.Columns.Add("Cancelled")
            TotalDataTable.Columns.Add("MRP")
            TotalDataTable.Columns.Add("TotalValue", Type.GetType("System.Double"))
            TotalDataTable.Columns.Add("ItemSlno")
            TotalDataTable.Columns.Add("ExternalMedicine")
            TotalDataTable.Columns.Add("ExternalMedicineCode")
            TotalDataTable.Columns.Add("OnceOnly")
            TotalDataTable.Columns.Add("Mark")
            TotalDataTable.Columns.Add("PrescDate")
            TotalDataTable.Columns.Add("Favourite")
            TotalDataTable.Columns.Add("ISCONSUMABLE")
            TotalDataTable.Columns.Add("catgalias")
            TotalDataTable.Columns.Add("AutoTimechange")
            TotalDataTable.Columns.Add("changeqty")
            TotalDataTable.Columns.Add("multidosageqty")
            TotalDataTable.Columns.Add("MultipleFreq")
            TotalDataTable.Columns.Add("MultiDosage")
            TotalDataTable.Columns.Add("SendRequest")
            TotalDataTable.Columns.Add("opn_key")
            TotalDataTable.Columns.Add("doctorname")
            TotalDataTable.Columns.Add("ControlledDrug")
            TotalDataTable.Columns.Add("INTMEDSTATUS")
            TotalDataTable.Columns.Add("IMC_STATUS")
            TotalDataTable.Columns.Add("IMD_PRESCENDDATE")
            TotalDataTable.Columns.Add("IMD_PRESCSTARTDATE")
            TotalDataTable.Columns.Add("RemoveReason")
            TotalDataTable.Columns.Add("IMC_DISCONTINUEDREASON")
            TotalDataTable.Columns.Add("IMC_DISCONTINUEDBY")
            TotalDataTable.Columns.Add("USERNAME")
            TotalDataTable.Columns.Add("IMD_DISCONTINUEDDATE")
            TotalDataTable.Columns.Add("MedDate")

            Dim i As Integer = 0

            ' Each source row costs two more round trips on the shared command and connection, one
            ' for the request state and one for the favourite count. This is why dbCommand is
            ' reset before each.
            For Each RowDatarowTemp In NewDataTable.Rows
                RowDatarow = TotalDataTable.NewRow
                i = i + 1
                ' Slno is renumbered 1, 2, 3… in query order. The source VSN_ORDER is kept as
                ' ItemSlno and is also what the request lookup matches against.
                RowDatarow.Item("Slno") = i
                RowDatarow.Item("Mod") = RowDatarowTemp.Item("Mod")
                RowDatarow.Item("GenericName") = RowDatarowTemp.Item("GenericName")
                RowDatarow.Item("GenericCode") = RowDatarowTemp.Item("GenericCode")
                RowDatarow.Item("MedicineName") = RowDatarowTemp.Item("MedicineName")
                RowDatarow.Item("ItemCode") = RowDatarowTemp.Item("ItemCode")
                RowDatarow.Item("Catagory") = RowDatarowTemp.Item("Catagory")
                RowDatarow.Item("Strength") = RowDatarowTemp.Item("Strength")
                ' A null dosage becomes an empty string. Otherwise, Val keeps the leading numeric
                ' part of the value's text, so 2.5 stays 2.5.
                If IsDBNull(RowDatarowTemp.Item("Dosage")) Then
                    RowDatarow.Item("Dosage") = ""
                Else
                    RowDatarow.Item("Dosage") = Val(RowDatarowTemp.Item("Dosage"))
                End If
                RowDatarow.Item("UOM") = RowDatarowTemp.Item("UOM")
                RowDatarow.Item("UOMCode") = RowDatarowTemp.Item("UOMCode")
                RowDatarow.Item("Frequency") = RowDatarowTemp.Item("Frequency")
                RowDatarow.Item("FrequencyCode") = RowDatarowTemp.Item("FrequencyCode")
                RowDatarow.Item("FM_CODE") = RowDatarowTemp.Item("FM_CODE")
                RowDatarow.Item("Route") = RowDatarowTemp.Item("Route")
                RowDatarow.Item("RouteCode") = RowDatarowTemp.Item("RouteCode")
                RowDatarow.Item("Remarks") = RowDatarowTemp.Item("Remarks")
                RowDatarow.Item("RMCode") = RowDatarowTemp.Item("RM_CODE")
                RowDatarow.Item("Period") = RowDatarowTemp.Item("Period")
                RowDatarow.Item("Total_Qty") = RowDatarowTemp.Item("Total_Qty")
                RowDatarow.Item("PeriodType") = RowDatarowTemp.Item("PeriodType")
                RowDatarow.Item("PeriodTypeDesc") = RowDatarowTemp.Item("PeriodTypeDesc")
                RowDatarow.Item("visitNo") = RowDatarowTemp.Item("visitNo")
                RowDatarow.Item("ExternalMedicine") = RowDatarowTemp.Item("ExternalMedicine")
                RowDatarow.Item("MRP") = RowDatarowTemp.Item("MRP")
                RowDatarow.Item("ItemSlno") = RowDatarowTemp.Item("Slno")
                RowDatarow.Item("ExternalMedicineCode") = RowDatarowTemp.Item("ExternalMedicineCode")
                ' TotalValue is the unit MRP times the total quantity. For example, MRP 6 and
                ' Total_Qty 10 give 60. MRP cannot be null because the query's decode always
                ' yields a number, so only a null quantity needs the DBNull case.
                If IsDBNull(RowDatarowTemp.Item("Total_Qty")) Then
                    RowDatarow.Item("TotalValue") = DBNull.Value
                Else
                    RowDatarow.Item("TotalValue") = RowDatarowTemp.Item("MRP") * RowDatarowTemp.Item("Total_Qty")
                End If
                RowDatarow.Item("ISCONSUMABLE") = RowDatarowTemp.Item("ISCONSUMABLE")
                RowDatarow.Item("catgalias") = RowDatarowTemp.Item("catgalias")
                ' Outpatient rows have no Time column, so reading it for them would throw. They
                ' get an empty string instead.
                If RowDatarowTemp.Item("Mod") = "OP" Then
                    RowDatarow.Item("Time") = ""
                Else
                    RowDatarow.Item("Time") = RowDatarowTemp.Item("TIME")
                End If
                ' A null Status becomes an empty string. Outpatient rows always carry '2' here.
                If Not IsDBNull(RowDatarowTemp.Item("STATUS")) Then
                    RowDatarow.Item("Status") = RowDatarowTemp.Item("STATUS")
                Else
                    RowDatarow.Item("Status") = ""
                End If
                RowDatarow.Item("OnceOnly") = RowDatarowTemp.Item("OnceOnly")
                RowDatarow.Item("PrescDate") = RowDatarowTemp.Item("PrescDate")
                RowDatarow.Item("multidosageqty") = RowDatarowTemp.Item("multidosageqty")
                RowDatarow.Item("MultipleFreq") = RowDatarowTemp.Item("MultipleFreq")
                RowDatarow.Item("MultiDosage") = RowDatarowTemp.Item("MultiDosage")
                RowDatarow.Item("IMC_STATUS") = RowDatarowTemp.Item("IMC_STATUS")
                RowDatarow.Item("IMD_PRESCENDDATE") = RowDatarowTemp.Item("IMD_PRESCENDDATE")
                RowDatarow.Item("RemoveReason") = RowDatarowTemp.Item("RemoveReason")
                RowDatarow.Item("IMD_PRESCSTARTDATE") = RowDatarowTemp.Item("IMD_PRESCSTARTDATE")
                RowDatarow.Item("IMC_DISCONTINUEDREASON") = RowDatarowTemp.Item("IMC_DISCONTINUEDREASON")
                RowDatarow.Item("IMC_DISCONTINUEDBY") = RowDatarowTemp.Item("IMC_DISCONTINUEDBY")
                RowDatarow.Item("IMD_DISCONTINUEDDATE") = RowDatarowTemp.Item("IMD_DISCONTINUEDDATE")
                RowDatarow.Item("MedDate") = RowDatarowTemp.Item("MedDate")
                ' The Mod just copied into the output row decides this. Outpatient rows have no
                ' SendRequest column, so they are fixed to "False". Inpatient rows map ONLINEYESNO
                ' 'N' to "False" and any other value to "True".
                If RowDatarow.Item("Mod") = "OP" Then
                    RowDatarow.Item("SendRequest") = "False"
                Else
                    If RowDatarowTemp.Item("SendRequest") = "N" Then
                        RowDatarow.Item("SendRequest") = "False"
                    Else
                        RowDatarow.Item("SendRequest") = "True"
                    End If
                End If
                'Pharmacy request status of the item
                QueryStr = " SELECT nvl(B.DRC_MARK,'N') DRC_MARK,nvl(B.DRN_SALEQTY,0) DRN_SALEQTY,nvl(B.DRN_CANCELQTY,0) DRN_CANCELQTY,Nvl(DRC_PRIORITY,'L') DRC_PRIORITY FROM PATDRGREQMST A, PATDRGREQDET B "
                ' The request is matched on the row's visitNo, its original VSN_ORDER and its item
                ' code. Only the first matching row is read, and only its first column. DRC_MARK
                ' 'Y' gives Billed 1. Any matching row at all sets Mark to "True", whatever
                ' DRC_MARK holds.
                QueryStr = QueryStr & " where A.DR_SLNO=B.DR_SLNO and A.IP_NO =:VisitNo "
                QueryStr = QueryStr & " and B.DRN_ORDER=:ItemOrder"
                QueryStr = QueryStr & " and IT_CODE=:ItemCode "
                dbCommand.CommandText = QueryStr
                dbCommand.Parameters.Clear()
                dbCommand.Parameters.AddWithValue("VisitNo", "" & RowDatarowTemp.Item("visitNo"))
                dbCommand.Parameters.AddWithValue("ItemOrder", RowDatarowTemp.Item("Slno"))
                dbCommand.Parameters.AddWithValue("ItemCode", "" & RowDatarowTemp.Item("ItemCode"))
                myreaderCategory = dbCommand.ExecuteReader()
                Using (myreaderCategory)
                    If myreaderCategory.HasRows Then
                        myreaderCategory.Read()
                        If myreaderCategory.GetValue(0) = "Y" Then
                            RowDatarow.Item("Billed") = 1
                        Else
                            RowDatarow.Item("Billed") = 0
                        End If
                        RowDatarow.Item("Mark") = "True"
                    Else
                        RowDatarow.Item("Billed") = 0
                        RowDatarow.Item("Cancelled") = 0
                        RowDatarow.Item("Mark") = "False"
                    End If
                End Using

                Dim iResult As Integer
                ' The favourite check counts drmedicine entries of consult type 'I' for this item
                ' and the caller's doctor. Any count above 0 gives "Y". Unlike the earlier
                ' bindings, Do_Code is trimmed without a fallback, so it must not be Nothing once
                ' rows are being copied.
                QueryStr = "select count(*) from drmedicine where it_code=:ItemCode and do_code=:DoCode"
                QueryStr = QueryStr + " and consult_type='I'"
                dbCommand.CommandText = QueryStr
                dbCommand.Parameters.Clear()
                dbCommand.Parameters.AddWithValue("ItemCode", RowDatarowTemp.Item("ItemCode").ToString.Trim)
                dbCommand.Parameters.AddWithValue("DoCode", Do_Code.Trim)
                iResult = dbCommand.ExecuteScalar
                If iResult > 0 Then
                    RowDatarow.Item("Favourite") = "Y"
                Else
                    RowDatarow.Item("Favourite") = "N"
                End If
                RowDatarow.Item("AutoTimeChange") = RowDatarowTemp.Item("AutoTimeChange")
                RowDatarow.Item("changeqty") = RowDatarowTemp.Item("changeqty")
                RowDatarow.Item("opn_key") = RowDatarowTemp.Item("opn_key")
                ' Both outpatient queries alias the doctor's name as doctorname, so this read
                ' works for every row shape.
                RowDatarow.Item("doctorname") = RowDatarowTemp.Item("doctorname")
                RowDatarow.Item("ControlledDrug") = RowDatarowTemp.Item("ControlledDrug")
                RowDatarow.Item("INTMEDSTATUS") = RowDatarowTemp.Item("INTMEDSTATUS")
                RowDatarow.Item("USERNAME") = RowDatarowTemp.Item("USERNAME")
                TotalDataTable.Rows.Add(RowDatarow)
            Next

            ' The connection is closed before returning. The Finally block still disposes the
            ' command and connection on both the success and failure paths.
            orcl.Close()
            Return TotalDataTable
        Catch ex As Exception
            ' The log entry records the class and method name, the message and the request's
            ' RawUrl. It therefore also needs a live HttpContext. After logging, the exception is
            ' wrapped with the original as InnerException, and the outer message is the fixed text
            ' followed directly by the inner message.
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load PreviousPrescription" & ex.Message, ex)
        Finally
            ' The readers are already closed by their Using blocks. Disposing here releases the
            ' command and the connection even when a query throws partway through.
            dbCommand.Dispose()
            orcl.Dispose()
        End Try

    End Function

End Class
