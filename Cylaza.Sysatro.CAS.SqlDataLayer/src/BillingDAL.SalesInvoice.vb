' Builds one Oracle query that reports charged lines for a set of units over a date range, and
' returns the rows as a DataTable. GetSalesInvoce appends 30 branches to the text, or 32 when room
' rent is requested, joined by UNION ALL: IP discharge-bill charges, OP bill charges, item bills
' and receipts, each shaped into the same columns. An outer select then keeps only rows whose
' doctor maps to the vendor code. Each branch calls AddInListParameters, which returns the "?"
' markers for the unit list and binds one value per unit on the shared command. OLE DB binds by
' position, so that command's Parameters collection is the state both methods share, and the text
' and the bound values must grow in step, with the vendor value bound last. The same table object
' is returned after success and after a logged error.
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreObjects


Partial Public Class BillingDAL

    ''' <summary>
    ''' Returns one row per charged line for the units in sMhCode and the inclusive date range,
    ''' limited to doctors mapped to sVendor. Type is 'IP', 'OP', 'Billing' or 'Registration'.
    ''' The room rent and nursing branches are added only when sGetRoomRent is exactly "Y"; the
    ''' check is case-sensitive.
    ''' </summary>
    Public Function GetSalesInvoce(ByVal dFromdate As Date, ByVal dTodate As Date, ByVal sMhCode As String, ByVal sVendor As String, Optional ByVal sGetRoomRent As String = "N") As DataTable
        ' Created before Try so that Finally can always dispose it. Disposing it closes it,
        ' whether the query ran or the method failed part way.
        Dim oConnection As New OleDbConnection
        ' A single command carries both the SQL text and every bound value. AddInListParameters
        ' adds values to this instance while the text is built, so this same instance must be the
        ' one that runs ExecuteReader.
        Dim oCommand As New OleDbCommand
        ' Supplies the connection string and, in Catch, the error log writer.
        Dim oAppSettings As New AppSettings
        ' Built by plain concatenation across all branches. Unit codes and the vendor code go in
        ' as bound values, while the dates are written into the text as literals.
        Dim sSQL As String = ""
        ' Created before Try so that Catch can return it. The method therefore never returns
        ' Nothing, and callers can read the table's Rows without a null check.
        Dim oDataTable As DataTable = New DataTable
        ' Every step from opening the connection to loading the rows is inside this Try. A failure
        ' at any point is logged and ends in the same return of oDataTable.
        Try
            ' If the connection string is missing or the open fails, no SQL is built and Catch
            ' returns the still-empty table.
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            ' The connection is attached before any parameters are added. The parameters do not
            ' depend on it; they only have to be in place before ExecuteReader.
            oCommand.Connection = oConnection

            ' The first branch fixes the result's column names and order. Later branches are
            ' matched by position only. Every branch must return these 16 columns in this
            ' order with compatible types: Type, Pc_Code, Pcc_Desc, Grossamt, Discount,
            ' Taxamt, Billcredit, Billdiscount, ptc_ptname, pt_no, spc_desc, doc_name,
            ' do_code, visitNo, billno, billdate.
            sSQL = "select * from (Select 'IP' Type,Prodescription.Pd_Code Pc_Code,Prodescription.Pdc_Desc Pcc_Desc,"
            ' Each factor is Nvl'd separately, so a missing quantity or rate gives a gross of
            ' 0 rather than null.
            sSQL = sSQL + " (Nvl(Svn_Qty,0) * Nvl(Svn_Rate,0)) Grossamt,Nvl(Patservice.Svn_Disamt,0) Discount,"
            ' Tax in this branch is Svn_Tottax alone, with nothing added. The Billdetl-based
            ' branches further down add Bdn_Totcess on top of their tax.
            sSQL = sSQL + " (Nvl(Svn_Tottax,0)) Taxamt,"
            ' Billcredit and Billdiscount are fixed at 0 in every IP and OP branch. Only the
            ' 'Billing' and 'Registration' branches compute them, from the bill or receipt mode.
            sSQL = sSQL + " 0 Billcredit,0 Billdiscount,"
            ' billdate shows the service date, but the range filter below uses the discharge
            ' bill date Dmd_Date. A service from before the range is therefore included when
            ' its discharge bill falls inside it.
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Patservice.ip_no visitNo,patservice.svc_no billno,patservice.SVD_DATE billdate "
            ' Every branch in the union uses inner joins written as a FROM list with WHERE
            ' conditions. A charge line is reported only when its patient, doctor and speciality
            ' rows all exist.
            sSQL = sSQL + "             From Patservice, Disbillmast, Prodescription, Progroup, Procategory,doctor,speciality,patient "
            ' A service line reaches the unit and date filters only through its discharge bill. A
            ' service not yet linked to a Disbillmast row cannot appear in this report.
            sSQL = sSQL + "             Where Patservice.Dmc_Slno = Disbillmast.Dmc_Slno "
            ' In this branch the Pc_Code and Pcc_Desc columns carry the procedure's own code and
            ' description, not a category. Progroup and Procategory are joined only to require
            ' that the procedure's group and category rows exist.
            sSQL = sSQL + " And   Patservice.Pd_Code = Prodescription.Pd_Code"
            sSQL = sSQL + " And   Prodescription.Pg_Code = Progroup.Pg_Code"
            sSQL = sSQL + " And   Procategory.Pc_Code = Progroup.Pc_Code"
            ' The patient comes from the discharge bill, not from the service line itself.
            sSQL = sSQL + " And   patient.pt_no = Disbillmast.pt_no"
            ' Here the doctor is the one on the service line, so the vendor filter is judged per
            ' service. The rent, nursing, surgery, sundry and canteen branches use the discharge
            ' bill's doctor instead.
            sSQL = sSQL + " And   Patservice.do_code = doctor.do_Code"
            ' A doctor with no matching speciality row drops the line here, before the outer
            ' vendor filter, which also works through speciality.
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            ' A discharge bill whose mode is not C, R or M is left out of every IP branch, because
            ' each of them repeats this test.
            sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
            ' Nvl makes a null cancel flag count as not cancelled. Without it, the null rows
            ' would be dropped, because null = 'N' is never true.
            sSQL = sSQL + " And   Nvl(Svc_Cancel,'N') = 'N'"
            ' The bill-level cancel flag is tested as well as the line's own flag. A cancelled
            ' discharge bill therefore hides all of its lines, even when the lines themselves are
            ' not flagged.
            sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
            ' This is the first AddInListParameters call. Its markers are the first "?" in the
            ' text, so the values it binds must be first in the collection, and they are, because
            ' nothing was added before it.
            sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            ' The dates are written with the invariant culture so the "/" separators always
            ' match the 'dd/mm/yyyy' mask. A culture-specific ToString could substitute
            ' another separator and make to_date fail. Pairing 00:00:00 on the start day with
            ' 23:59:59 on the end day makes both days inclusive, so a bill stamped 18:30 on
            ' the end date is still counted.
            sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            ' UNION ALL keeps identical rows. Two identical charge lines on one bill are both
            ' summed; plain UNION would merge them and undercount.
            sSQL = sSQL + " Union All "
            ' Visit charges are reported under one category per unit, taken from
            ' Ipparam.Ipc_Vscode, rather than under a procedure code.
            sSQL = sSQL + " Select 'IP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            ' Gross is the visit rate alone, with no quantity applied, so each Patvisit row counts
            ' as one visit. Discount and tax come from the same visit row.
            sSQL = sSQL + " (Nvl(Vsn_Rate,0)) Grossamt,Nvl(Patvisit.Vsn_Disamt,0) Discount,(Nvl(Vsn_Tottax,0)) Taxamt,"
            sSQL = sSQL + " 0 Billcredit,0 Billdiscount,"
            ' billno here is the visit serial VS_SLNO and billdate is the visit date, while the
            ' range filter still uses the discharge bill's date.
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Patvisit.ip_no visitNo,Patvisit.VS_SLNO billno,Patvisit.VSD_DATE billdate "
            sSQL = sSQL + " From Patvisit,Disbillmast,Ipparam,Procategory,doctor,speciality,patient"
            ' Visits are tied to the report only through the discharge bill they were settled on.
            sSQL = sSQL + " Where Patvisit.Dmc_Slno = Disbillmast.Dmc_Slno"
            sSQL = sSQL + " And   Procategory.Pc_Code = Ipparam.Ipc_Vscode"
            ' Ipparam supplies the category for each unit through an inner join. A unit with
            ' no Ipparam row loses this branch entirely. A second row for the same unit would
            ' repeat every line.
            sSQL = sSQL + " And   Disbillmast.Mh_Code = Ipparam.Mh_Code"
            sSQL = sSQL + " And   patient.pt_no = Disbillmast.pt_no"
            ' As in the service branch, the doctor is the one on the visit row, not the one on the
            ' discharge bill.
            sSQL = sSQL + " And   Patvisit.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
            ' The visit's own cancel flag must also be unset. A null flag counts as not cancelled,
            ' as with every Nvl test in this query.
            sSQL = sSQL + " And   Nvl(Vsc_Cancel,'N') = 'N'"
            ' This is the second unit-list call. Its markers come after the first branch's in the
            ' text, so its values are bound after the first set, in the same order.
            sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            ' Both the rent and nursing branches depend on this flag. Each adds its own
            ' unit-code parameters, which shifts the vendor marker's position. The append
            ' order is what keeps the vendor marker last.
            If sGetRoomRent = "Y" Then
                ' These two branches sit between the visit branch and the surgery branches. When
                ' they are included, every later unit marker moves further along the text, and the
                ' two AddInListParameters calls inside this block keep the bound values in step.
                sSQL = sSQL + " Union All"
                sSQL = sSQL + " Select 'IP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
                ' Rent is Rdn_Amount × Rdn_Days, except when Dmc_Hour is set to something
                ' other than 'N' and Dmc_Minhourtaken is 'Y'; then it is charged once.
                ' Example: 500 × 3 days = 1500 normally, or 500 in the hourly minimum case. If
                ' either factor is null, the outer Nvl gives 0.
                sSQL = sSQL + " ((Nvl(Rdn_Amount * Decode(Nvl(Dmc_Hour,'N'),'N',Rdn_Days,Decode(Nvl(Dmc_Minhourtaken,'N'),'Y',1,Rdn_Days)),0))) Grossamt,"
                ' Discount and tax come straight from the rent line.
                sSQL = sSQL + " Nvl(Disrmrentdetl.Rdn_Disamt,0) Discount,"
                sSQL = sSQL + " (Nvl(Disrmrentdetl.Rdn_Tottax,0)) Taxamt,"
                sSQL = sSQL + " 0 Billcredit,0 Billdiscount,"
                ' From this branch on, the IP branches report the discharge bill number and date.
                ' Their billdate is then the same date that the range filter tests, unlike the
                ' service and visit branches.
                sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Disbillmast.ip_no visitNo,Disbillmast.DM_NO billno,Disbillmast.DMD_DATE billdate  "
                ' Disroomdetl is joined to match each rent line to its stay and to test the stay's
                ' day count. Its own columns are not selected.
                sSQL = sSQL + " From Disrmrentdetl,Disbillmast,Procategory,Disroomdetl,doctor,speciality,patient"
                sSQL = sSQL + " Where Disrmrentdetl.Dmc_Slno = Disbillmast.Dmc_Slno"
                ' The category comes from the rent line's own Pc_Code. Different rent lines can
                ' therefore fall under different categories, unlike nursing, which uses one
                ' category per unit.
                sSQL = sSQL + " And   Disrmrentdetl.Pc_Code = Procategory.Pc_Code"
                ' All five keys must match so each rent line pairs with its own room stay.
                ' Dropping any of them could pair a rent line with other stays on the same
                ' bill and repeat it.
                sSQL = sSQL + " And   Disrmrentdetl.Rm_Slno = Disroomdetl.Rm_Slno"
                sSQL = sSQL + " And   Disrmrentdetl.Rt_Code = Disroomdetl.Rt_Code"
                sSQL = sSQL + " And   Disrmrentdetl.Bd_Code = Disroomdetl.Bd_Code"
                sSQL = sSQL + " And   Disrmrentdetl.Dmc_Slno = Disroomdetl.Dmc_Slno"
                sSQL = sSQL + " And   Disrmrentdetl.Rmc_Occupby = Disroomdetl.Dmc_Occupby"
                sSQL = sSQL + " And   patient.pt_no = Disbillmast.pt_no"
                ' The doctor is the one on the discharge bill, so all rent rows of one bill share
                ' that doctor for the vendor filter.
                sSQL = sSQL + " And   Disbillmast.do_code = doctor.do_Code"
                sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
                sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
                ' Room stays with zero or null days produce no rent rows.
                sSQL = sSQL + " And   Nvl(Disroomdetl.Drn_Days,0) > 0"
                ' The discharge bill's cancel flag is the only cancel test in the rent branch.
                sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"

                ' This is the first of the two calls that run only when room rent is requested. It
                ' adds one more set of unit values in the middle of the collection.
                sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
                sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
                sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

                sSQL = sSQL + " Union All"
                ' Nursing charges are reported under one category per unit, taken from
                ' Ipparam.Ipc_Nucode.
                sSQL = sSQL + " Select 'IP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
                ' Nursing gross is days × daily amount, for example 4 × 250 = 1000. This
                ' branch carries no discount or tax.
                sSQL = sSQL + " ( (Nvl(Disroomdetl.Drn_Nurdays,0) * Nvl(Disroomdetl.Drn_Nuramt,0)) ) Grossamt,0 Discount,"
                sSQL = sSQL + " (0) Taxamt,0 Billcredit,0 Billdiscount,"
                sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Disbillmast.ip_no visitNo,Disbillmast.DM_NO billno,Disbillmast.DMD_DATE billdate "
                ' Ipparam is joined to the discharge bill's unit, so each unit reads its own
                ' nursing category.
                sSQL = sSQL + " From Disroomdetl,Disbillmast,Ipparam,Procategory,doctor,speciality,patient"
                ' Each room stay on a discharge bill gives one nursing row. No day count is tested
                ' here, so a stay with 0 nursing days still yields a row whose Grossamt is 0.
                sSQL = sSQL + " Where Disbillmast.Dmc_Slno = Disroomdetl.Dmc_Slno"
                sSQL = sSQL + " And   Ipparam.Ipc_Nucode = Procategory.Pc_Code"
                sSQL = sSQL + " And   Disbillmast.Mh_Code = Ipparam.Mh_Code"
                sSQL = sSQL + " And   patient.pt_no = Disbillmast.pt_no"
                sSQL = sSQL + " And   Disbillmast.do_code = doctor.do_Code"
                sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
                sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
                ' The stay's own cancel flag is tested here in addition to the bill's.
                sSQL = sSQL + " And   Nvl(Disroomdetl.Dmc_Cancel,'N') = 'N'"
                sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
                ' This is the second rent-block call. After it, the surgery branches resume with
                ' their markers shifted by two unit lists.
                sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
                sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
                sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            End If
            ' Each IP surgery branch reads one fee column of Patsurgery and pairs it with its own
            ' Ipparam category column. For example, a surgery with operation 5000, theater 2000,
            ' chief 1500 and no assistant fees gives three rows; the assistant branches pass over
            ' it.
            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'IP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            ' The operation fee carries its own discount, Srn_Operdis, and its own tax,
            ' Srn_Opertottax.
            sSQL = sSQL + " (Nvl(Srn_Operation,0)) Grossamt,Nvl(Srn_Operdis,0) Discount,"
            sSQL = sSQL + " (Nvl(Srn_Opertottax,0)) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Disbillmast.ip_no visitNo,Disbillmast.DM_NO billno,Disbillmast.DMD_DATE billdate "
            ' Patsurgery reaches the report through its discharge bill. Surgeries not yet on a
            ' discharge bill are absent from the IP side.
            sSQL = sSQL + " From Disbillmast,Patsurgery,Ipparam,Procategory,doctor,speciality,patient"
            sSQL = sSQL + " Where Patsurgery.Dmc_Slno = Disbillmast.Dmc_Slno"
            ' Ipc_Oper gives the category for operation fees. A unit whose Ipparam row leaves this
            ' null gets no operation rows, because null never equals a Pc_Code.
            sSQL = sSQL + " And   Procategory.Pc_Code = Ipparam.Ipc_Oper"
            sSQL = sSQL + " And   Disbillmast.Mh_Code = Ipparam.Mh_Code"
            sSQL = sSQL + " And   patient.pt_no = Disbillmast.pt_no"
            ' The doctor is the one on the discharge bill, not a doctor recorded on the surgery.
            sSQL = sSQL + " And   Disbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
            ' Each surgery fee component becomes its own row. The > 0 test skips components
            ' that were not charged, so zero lines never appear.
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_Operation,0) > 0"
            ' The surgery's own cancel flag is checked in every surgery branch, on top of the
            ' discharge bill's flag.
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
            ' Each surgery branch binds its own copy of the unit list, so each one adds as many
            ' values as there are units.
            sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'IP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            ' The theater fee has its own discount, Srn_Theardis, and its own tax,
            ' Srn_Theattottax.
            sSQL = sSQL + " (Nvl(Srn_Theater,0)) Grossamt,Nvl(Srn_Theardis,0) Discount,"
            sSQL = sSQL + " (Nvl(Srn_Theattottax,0)) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Disbillmast.ip_no visitNo,Disbillmast.DM_NO billno,Disbillmast.DMD_DATE billdate "
            sSQL = sSQL + " From Disbillmast,Patsurgery,Ipparam,Procategory,doctor,speciality,patient"
            sSQL = sSQL + " Where Patsurgery.Dmc_Slno = Disbillmast.Dmc_Slno"
            ' Theater fees are reported under the category in Ipparam.Ipc_Ther.
            sSQL = sSQL + " And   Procategory.Pc_Code = Ipparam.Ipc_Ther"
            sSQL = sSQL + " And   Disbillmast.Mh_Code = Ipparam.Mh_Code"
            sSQL = sSQL + " And   patient.pt_no = Disbillmast.pt_no"
            sSQL = sSQL + " And   Disbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_Theater,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'IP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            ' The chief's fee has no discount or tax column here, so both are reported as 0.
            sSQL = sSQL + " (Nvl(Srn_Chief,0)) Grossamt,0 Discount,"
            sSQL = sSQL + " (0) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Disbillmast.ip_no visitNo,Disbillmast.DM_NO billno,Disbillmast.DMD_DATE billdate "
            sSQL = sSQL + " From Disbillmast,Patsurgery,Ipparam,Procategory,doctor,speciality,patient"
            sSQL = sSQL + " Where Patsurgery.Dmc_Slno = Disbillmast.Dmc_Slno"
            ' Chief fees fall under Ipparam.Ipc_Chief.
            sSQL = sSQL + " And   Procategory.Pc_Code = Ipparam.Ipc_Chief"
            sSQL = sSQL + " And   Disbillmast.Mh_Code = Ipparam.Mh_Code"
            sSQL = sSQL + " And   patient.pt_no = Disbillmast.pt_no"
            sSQL = sSQL + " And   Disbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_Chief,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'IP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            ' First assistant fees carry no discount or tax, so both are reported as 0.
            sSQL = sSQL + " (Nvl(Srn_1stasst,0)) Grossamt,0 Discount,"
            sSQL = sSQL + " (0) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Disbillmast.ip_no visitNo,Disbillmast.DM_NO billno,Disbillmast.DMD_DATE billdate "
            sSQL = sSQL + " From Disbillmast,Patsurgery,Ipparam,Procategory,doctor,speciality,patient"
            sSQL = sSQL + " Where Patsurgery.Dmc_Slno = Disbillmast.Dmc_Slno"
            ' First assistant fees fall under Ipparam.Ipc_1stasst.
            sSQL = sSQL + " And   Procategory.Pc_Code = Ipparam.Ipc_1stasst"
            sSQL = sSQL + " And   Disbillmast.Mh_Code = Ipparam.Mh_Code"
            sSQL = sSQL + " And   patient.pt_no = Disbillmast.pt_no"
            sSQL = sSQL + " And   Disbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_1stasst,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'IP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            ' Second assistant fees carry no discount or tax.
            sSQL = sSQL + " (Nvl(Srn_2ndasst,0)) Grossamt,0 Discount,"
            sSQL = sSQL + " (0) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Disbillmast.ip_no visitNo,Disbillmast.DM_NO billno,Disbillmast.DMD_DATE billdate "
            sSQL = sSQL + " From Disbillmast,Patsurgery,Ipparam,Procategory,doctor,speciality,patient"
            sSQL = sSQL + " Where Patsurgery.Dmc_Slno = Disbillmast.Dmc_Slno"
            ' Second assistant fees fall under Ipparam.Ipc_2ndasst.
            sSQL = sSQL + " And   Procategory.Pc_Code = Ipparam.Ipc_2ndasst"
            sSQL = sSQL + " And   Disbillmast.Mh_Code = Ipparam.Mh_Code"
            sSQL = sSQL + " And   patient.pt_no = Disbillmast.pt_no"
            sSQL = sSQL + " And   Disbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_2ndasst,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'IP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            ' Third assistant fees carry no discount or tax.
            sSQL = sSQL + " (Nvl(Srn_3rdasst,0)) Grossamt,0 Discount,"
            sSQL = sSQL + " (0) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Disbillmast.ip_no visitNo,Disbillmast.DM_NO billno,Disbillmast.DMD_DATE billdate "
            sSQL = sSQL + " From Disbillmast,Patsurgery,Ipparam,Procategory,doctor,speciality,patient"
            sSQL = sSQL + " Where Patsurgery.Dmc_Slno = Disbillmast.Dmc_Slno"
            ' Third assistant fees fall under Ipparam.Ipc_3rdasst.
            sSQL = sSQL + " And   Procategory.Pc_Code = Ipparam.Ipc_3rdasst"
            sSQL = sSQL + " And   Disbillmast.Mh_Code = Ipparam.Mh_Code"
            sSQL = sSQL + " And   patient.pt_no = Disbillmast.pt_no"
            sSQL = sSQL + " And   Disbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_3rdasst,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'IP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            ' Guest fees carry no discount or tax.
            sSQL = sSQL + " (Nvl(Srn_Guest,0)) Grossamt,0 Discount,"
            sSQL = sSQL + " (0) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Disbillmast.ip_no visitNo,Disbillmast.DM_NO billno,Disbillmast.DMD_DATE billdate "
            sSQL = sSQL + " From Disbillmast,Patsurgery,Ipparam,Procategory,doctor,speciality,patient"
            sSQL = sSQL + " Where Patsurgery.Dmc_Slno = Disbillmast.Dmc_Slno"
            ' Guest fees fall under Ipparam.Ipc_Guest.
            sSQL = sSQL + " And   Procategory.Pc_Code = Ipparam.Ipc_Guest"
            sSQL = sSQL + " And   Disbillmast.Mh_Code = Ipparam.Mh_Code"
            sSQL = sSQL + " And   patient.pt_no = Disbillmast.pt_no"
            sSQL = sSQL + " And   Disbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_Guest,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"


            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'IP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            ' The anesthesia fee has a discount, Srn_Antdis, but its tax is fixed at 0 on the next
            ' line.
            sSQL = sSQL + " (Nvl(Srn_Antest,0)) Grossamt,Nvl(Srn_Antdis,0) Discount,"
            sSQL = sSQL + " (0) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Disbillmast.ip_no visitNo,Disbillmast.DM_NO billno,Disbillmast.DMD_DATE billdate "
            sSQL = sSQL + " From Disbillmast,Patsurgery,Ipparam,Procategory,doctor,speciality,patient"
            sSQL = sSQL + " Where Patsurgery.Dmc_Slno = Disbillmast.Dmc_Slno"
            ' Anesthesia fees fall under Ipparam.Ipc_Anest.
            sSQL = sSQL + " And   Procategory.Pc_Code = Ipparam.Ipc_Anest"
            sSQL = sSQL + " And   Disbillmast.Mh_Code = Ipparam.Mh_Code"
            sSQL = sSQL + " And   patient.pt_no = Disbillmast.pt_no"
            sSQL = sSQL + " And   Disbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_Antest,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'IP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            ' The second anesthesia fee carries neither discount nor tax.
            sSQL = sSQL + " (Nvl(Srn_Antest2,0)) Grossamt,0 Discount,"
            sSQL = sSQL + " (0) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Disbillmast.ip_no visitNo,Disbillmast.DM_NO billno,Disbillmast.DMD_DATE billdate "
            sSQL = sSQL + " From Disbillmast, Patsurgery,Ipparam,Procategory,doctor,speciality,patient"
            sSQL = sSQL + " Where Patsurgery.Dmc_Slno = Disbillmast.Dmc_Slno"
            ' Second anesthesia fees fall under Ipparam.Ipc_Anest2.
            sSQL = sSQL + " And   Procategory.Pc_Code = Ipparam.Ipc_Anest2"
            sSQL = sSQL + " And   Disbillmast.Mh_Code = Ipparam.Mh_Code"
            sSQL = sSQL + " And   patient.pt_no = Disbillmast.pt_no"
            sSQL = sSQL + " And   Disbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_Antest2,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
            ' In this branch the mode test comes after the cancel tests. The order of the AND
            ' conditions has no effect. Only the unit marker's place among the other "?" markers
            ' matters.
            sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            ' Sundry surgery items again report the procedure code and description in the Pc_Code
            ' and Pcc_Desc columns.
            sSQL = sSQL + " Select 'IP' Type,Prodescription.Pd_Code Pc_Code,Prodescription.Pdc_Desc Pcc_Desc,"
            ' The line amount is stored net of discount, so the discount is added back to
            ' report gross. Example: 900 net + 100 discount gives Grossamt 1000 and Discount
            ' 100.
            sSQL = sSQL + " (Nvl(Patsurother.Pdn_Amount,0) + Nvl(Patsurother.Srn_Discount,0)) Grossamt,"
            sSQL = sSQL + " Nvl(Patsurother.Srn_Discount,0) Discount,"
            ' Tax is Psn_Tottax from the sundry line, with no cess added.
            sSQL = sSQL + " (Nvl(Patsurother.Psn_Tottax,0)) Taxamt,"
            sSQL = sSQL + " 0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Disbillmast.ip_no visitNo,Disbillmast.DM_NO billno,Disbillmast.DMD_DATE billdate "
            sSQL = sSQL + " From Disbillmast,Patsurgery,Patsurother,Prodescription,Progroup,Procategory,doctor,speciality,patient"
            sSQL = sSQL + " Where Patsurgery.Dmc_Slno = Disbillmast.Dmc_Slno"
            ' Sundry surgery items reach the discharge bill through Patsurgery, so both the
            ' item's and the surgery's cancel flags are checked.
            sSQL = sSQL + " And   Patsurother.Sr_Slno = Patsurgery.Sr_Slno"
            ' The procedure, group and category joins require the sundry item's procedure chain to
            ' exist, although only Prodescription columns are selected.
            sSQL = sSQL + " And   Patsurother.Pd_Code = Prodescription.Pd_Code"
            sSQL = sSQL + " And   Prodescription.Pg_Code = Progroup.Pg_Code"
            sSQL = sSQL + " And   Procategory.Pc_Code = Progroup.Pc_Code"
            sSQL = sSQL + " And   patient.pt_no = Disbillmast.pt_no"
            ' The doctor comes from the discharge bill.
            sSQL = sSQL + " And   Disbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Nvl(Patsurother.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            ' This branch reports the itemised surgery detail rows in Patsurdetl.
            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'IP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            ' Unlike the sundry branch, gross is Srn_Amount as stored, with no discount added
            ' back. For example, a stored amount of 1000 with discount 100 reports Grossamt 1000
            ' and Discount 100.
            sSQL = sSQL + " (Nvl(Patsurdetl.Srn_Amount,0)) Grossamt,Nvl(Patsurdetl.Srn_Discount,0) Discount,"
            sSQL = sSQL + " (Nvl(Patsurdetl.Psn_Tottax,0)) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Disbillmast.ip_no visitNo,Disbillmast.DM_NO billno,Disbillmast.DMD_DATE billdate "
            sSQL = sSQL + " From Disbillmast,Patsurgery,Procategory,Patsurdetl,doctor,speciality,patient"
            sSQL = sSQL + " Where Patsurgery.Dmc_Slno = Disbillmast.Dmc_Slno"
            ' Detail rows reach the discharge bill through their surgery's Sr_Slno.
            sSQL = sSQL + " And   Patsurdetl.Sr_Slno = Patsurgery.Sr_Slno"
            ' The category comes from each detail row's own Pc_Code rather than from Ipparam.
            sSQL = sSQL + " And   Procategory.Pc_Code = Patsurdetl.Pc_Code"
            sSQL = sSQL + " And   patient.pt_no = Disbillmast.pt_no"
            sSQL = sSQL + " And   Disbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
            ' The detail row's own cancel flag is checked along with the surgery's and the bill's.
            sSQL = sSQL + " And   Nvl(Patsurdetl.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ") "
            sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            ' Canteen bills settled on a discharge bill are reported under one category per unit.
            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'IP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            ' Canteen gross is the net amount less Cmn_Outcoll, for example 300 − 50 = 250. It
            ' carries no discount or tax.
            sSQL = sSQL + " (Nvl(Cmn_Netamt,0) - Nvl(Cmn_Outcoll,0)) Grossamt,0 Discount,"
            sSQL = sSQL + " (0) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Disbillmast.ip_no visitNo,Disbillmast.DM_NO billno,Disbillmast.DMD_DATE billdate "
            ' Canbillmast links to the discharge bill through Dmc_Slno, and its amounts are taken
            ' from the canteen bill header.
            sSQL = sSQL + " From Canbillmast,Disbillmast,Ipparam,Procategory,doctor,speciality,patient"
            sSQL = sSQL + " Where Canbillmast.Dmc_Slno = Disbillmast.Dmc_Slno"
            ' The category comes from Ipparam.Ipc_Canteencode.
            sSQL = sSQL + " And   Ipparam.Ipc_Canteencode = Procategory.Pc_Code"
            sSQL = sSQL + " And   Disbillmast.Mh_Code = Ipparam.Mh_Code"
            sSQL = sSQL + " And   patient.pt_no = Disbillmast.pt_no"
            sSQL = sSQL + " And   Disbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            ' Only canteen bills of mode 'I' that are attached to a discharge bill are
            ' counted.
            sSQL = sSQL + " And   Canbillmast.Cmc_Cacr = 'I'"
            sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
            ' The canteen bill's own cancel flag must also be unset.
            sSQL = sSQL + " And   Nvl(Canbillmast.Cmc_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            ' IP item-bill lines report the procedure code and description.
            sSQL = sSQL + " Select 'IP' Type,Prodescription.Pd_Code Pc_Code,Prodescription.Pdc_Desc Pcc_Desc,"
            ' Gross is rate times quantity, for example 120 × 3 = 360, and the discount comes from
            ' the line.
            sSQL = sSQL + " ( (Billdetl.Pdn_Rate * Pdn_Qty)) Grossamt,Nvl(Billdetl.Bmn_Disamt,0) Discount,"
            ' Both tax parts are Nvl'd before adding, so tax 18 with cess null gives 18.
            sSQL = sSQL + " (Nvl(Billdetl.Bdn_Tottax,0) + Nvl(Billdetl.Bdn_Totcess,0)) Taxamt,"
            sSQL = sSQL + " 0 Billcredit,0 Billdiscount,"
            ' visitNo is the item bill's ip_no, and billno and billdate come from Billmast, while
            ' the range is judged on the linked discharge bill.
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Billmast.ip_no visitNo,Billmast.BM_NO billno,Billmast.BMD_DATE billdate "
            ' Faparam is joined only to read the unit's posting flag.
            sSQL = sSQL + " From Billdetl,Billmast,Prodescription,Progroup,Procategory,Disbillmast,Faparam,doctor,speciality,patient"
            sSQL = sSQL + " Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno"
            ' IP item bills are tied to a discharge bill and filtered by that bill's unit and
            ' date, not by Billmast's own date. billdate still shows BMD_DATE.
            sSQL = sSQL + " And   Billmast.Dmc_Slno = Disbillmast.Dmc_Slno"
            sSQL = sSQL + " And   Billdetl.Pd_Code = Prodescription.Pd_Code"
            sSQL = sSQL + " And   Prodescription.Pg_Code = Progroup.Pg_Code"
            sSQL = sSQL + " And   Procategory.Pc_Code = Progroup.Pc_Code"
            ' Faparam is matched to the discharge bill's unit. A unit with no Faparam row loses
            ' this branch entirely.
            sSQL = sSQL + " And   Disbillmast.Mh_Code = Faparam.Mh_Code"
            sSQL = sSQL + " And   patient.pt_no = Billmast.pt_no"
            sSQL = sSQL + " And   Billmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            ' Only item bills of mode 'I' are taken here; other modes are reported by the
            ' 'Billing' branch.
            sSQL = sSQL + " And   Billmast.Bmc_Cacr = 'I'"
            sSQL = sSQL + " And   Disbillmast.Dmc_Cacr In ('C','R','M')"
            ' When Pac_Opipcrposting is 'N' (or null), IP credit bills (Bmc_Cacr 'I') are
            ' reported here under their discharge bill. When it is 'Y', they are reported only
            ' in the 'Billing' branch. The flag routes each such bill to exactly one branch.
            sSQL = sSQL + " And   Nvl(Faparam.Pac_Opipcrposting,'N') = 'N'"
            ' The item bill's own cancel flag must be 'N' or null.
            sSQL = sSQL + " And   Nvl(Billmast.Bmc_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
            ' This is the last unit-list call on the IP side.
            sSQL = sSQL + " And   Disbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            ' The OP surgery branches mirror the IP ones, with categories taken from Opparam
            ' instead of Ipparam.
            sSQL = sSQL + " Select 'OP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            sSQL = sSQL + " (Nvl(Srn_Operation,0)) Grossamt,Nvl(Srn_Operdis,0) Discount,"
            sSQL = sSQL + " (Nvl(Srn_Opertottax,0)) Taxamt,0 Billcredit,0 Billdiscount,"
            ' OP branches report the OP visit number, OP bill number and OP bill date, which is
            ' also the date the range filter tests.
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Opbillmast.OP_VISTNO visitNo,Opbillmast.OP_NO billno,Opbillmast.OPD_DATE billdate "
            sSQL = sSQL + " From Opbillmast,Patsurgery,Opparam,Procategory,doctor,speciality,patient "
            ' In OP, each surgery fee component carries its own OP bill link
            ' (Operation_Opslno, Theater_Opslno and so on). Different components of one
            ' surgery can therefore land on different OP bills and dates.
            sSQL = sSQL + " Where Patsurgery.Operation_Opslno = Opbillmast.Opc_Slno"
            ' Operation fees fall under Opparam.Opc_Oper.
            sSQL = sSQL + " And   Procategory.Pc_Code = Opparam.Opc_Oper"
            ' A surgery whose operation fee is null or 0 gives no operation row on the OP side
            ' either.
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_Operation,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            ' The patient comes from the OP bill.
            sSQL = sSQL + " And   patient.pt_no = Opbillmast.pt_no"
            ' The doctor comes from the OP bill, so the vendor filter uses the OP bill's doctor.
            sSQL = sSQL + " And   Opbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            ' For OP bills, only the value 'C' marks a bill as cancelled. Any other value, or
            ' null, is kept.
            sSQL = sSQL + " And   Nvl(Opbillmast.Opn_Cancel,'N') <> 'C'"
            ' The OP bill's mode must be C, R or M in every OP surgery branch.
            sSQL = sSQL + " And   Opbillmast.Opc_Cacr In ('C','R','M')"
            ' The unit filter is applied to the OP bill, so a surgery fee appears under the unit
            ' of the OP bill it is linked to.
            sSQL = sSQL + " And   Opbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Opbillmast.Opd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Opbillmast.Opd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'OP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            ' Theater fees keep their own discount and tax, as on the IP side.
            sSQL = sSQL + " (Nvl(Srn_Theater,0)) Grossamt,Nvl(Srn_Theardis,0) Discount,"
            sSQL = sSQL + " (Nvl(Srn_Theattottax,0)) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Opbillmast.OP_VISTNO visitNo,Opbillmast.OP_NO billno,Opbillmast.OPD_DATE billdate "
            sSQL = sSQL + " From Opbillmast,Patsurgery,Opparam,Procategory,doctor,speciality,patient"
            ' The theater fee is found through its own link column, Theater_Opslno.
            sSQL = sSQL + " Where Patsurgery.Theater_Opslno = Opbillmast.Opc_Slno"
            ' Theater fees fall under Opparam.Opc_Ther.
            sSQL = sSQL + " And   Procategory.Pc_Code = Opparam.Opc_Ther"
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_Theater,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   patient.pt_no = Opbillmast.pt_no"
            sSQL = sSQL + " And   Opbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Nvl(Opbillmast.Opn_Cancel,'N') <> 'C'"
            sSQL = sSQL + " And   Opbillmast.Opc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Opbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Opbillmast.Opd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Opbillmast.Opd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'OP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            ' The chief fee carries no discount or tax in OP either.
            sSQL = sSQL + " (Nvl(Srn_Chief,0)) Grossamt,0 Discount,"
            sSQL = sSQL + " (0) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Opbillmast.OP_VISTNO visitNo,Opbillmast.OP_NO billno,Opbillmast.OPD_DATE billdate "
            sSQL = sSQL + " From Opbillmast,Patsurgery,Opparam,Procategory,doctor,speciality,patient"
            ' The chief fee is found through Chief_Opslno.
            sSQL = sSQL + " Where Patsurgery.Chief_Opslno = Opbillmast.Opc_Slno"
            ' Chief fees fall under Opparam.Opc_Chief.
            sSQL = sSQL + " And   Procategory.Pc_Code = Opparam.Opc_Chief"
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_Chief,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   patient.pt_no = Opbillmast.pt_no"
            sSQL = sSQL + " And   Opbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Nvl(Opbillmast.Opn_Cancel,'N') <> 'C'"
            sSQL = sSQL + " And   Opbillmast.Opc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Opbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Opbillmast.Opd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Opbillmast.Opd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'OP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            sSQL = sSQL + " (Nvl(Srn_1stasst,0)) Grossamt,0 Discount,"
            sSQL = sSQL + " (0) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Opbillmast.OP_VISTNO visitNo,Opbillmast.OP_NO billno,Opbillmast.OPD_DATE billdate "
            sSQL = sSQL + " From Opbillmast,Patsurgery,Opparam,Procategory,doctor,speciality,patient"
            ' The first assistant fee is found through D1stasst_Opslno and falls under Opc_1stasst
            ' on the next line.
            sSQL = sSQL + " Where Patsurgery.D1stasst_Opslno = Opbillmast.Opc_Slno"
            sSQL = sSQL + " And   Procategory.Pc_Code = Opparam.Opc_1stasst"
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_1stasst,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   patient.pt_no = Opbillmast.pt_no"
            sSQL = sSQL + " And   Opbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Nvl(Opbillmast.Opn_Cancel,'N') <> 'C'"
            sSQL = sSQL + " And   Opbillmast.Opc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Opbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Opbillmast.Opd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Opbillmast.Opd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'OP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            sSQL = sSQL + " (Nvl(Srn_2ndasst,0)) Grossamt,0 Discount,"
            sSQL = sSQL + " (0) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Opbillmast.OP_VISTNO visitNo,Opbillmast.OP_NO billno,Opbillmast.OPD_DATE billdate "
            sSQL = sSQL + " From Opbillmast,Patsurgery,Opparam,Procategory,doctor,speciality,patient"
            ' The second assistant fee is found through D2ndasst_Opslno and falls under
            ' Opc_2ndasst.
            sSQL = sSQL + " Where Patsurgery.D2ndasst_Opslno = Opbillmast.Opc_Slno"
            sSQL = sSQL + " And   Procategory.Pc_Code = Opparam.Opc_2ndasst"
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_2ndasst,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   patient.pt_no = Opbillmast.pt_no"
            sSQL = sSQL + " And   Opbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Nvl(Opbillmast.Opn_Cancel,'N') <> 'C'"
            sSQL = sSQL + " And   Opbillmast.Opc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Opbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Opbillmast.Opd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Opbillmast.Opd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'OP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            sSQL = sSQL + " (Nvl(Srn_3rdasst,0)) Grossamt,0 Discount,"
            sSQL = sSQL + " (0) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Opbillmast.OP_VISTNO visitNo,Opbillmast.OP_NO billno,Opbillmast.OPD_DATE billdate "
            sSQL = sSQL + " From Opbillmast,Patsurgery,Opparam,Procategory,doctor,speciality,patient"
            ' The third assistant fee is found through D3rdasst_Opslno and falls under
            ' Opc_3rdasst.
            sSQL = sSQL + " Where Patsurgery.D3rdasst_Opslno = Opbillmast.Opc_Slno"
            sSQL = sSQL + " And   Procategory.Pc_Code = Opparam.Opc_3rdasst"
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_3rdasst,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   patient.pt_no = Opbillmast.pt_no"
            sSQL = sSQL + " And   Opbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Nvl(Opbillmast.Opn_Cancel,'N') <> 'C'"
            sSQL = sSQL + " And   Opbillmast.Opc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Opbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Opbillmast.Opd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Opbillmast.Opd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'OP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            sSQL = sSQL + " (Nvl(Srn_Guest,0)) Grossamt,0 Discount,"
            sSQL = sSQL + " (0) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Opbillmast.OP_VISTNO visitNo,Opbillmast.OP_NO billno,Opbillmast.OPD_DATE billdate "
            sSQL = sSQL + " From Opbillmast,Patsurgery,Opparam,Procategory,doctor,speciality,patient"
            ' The guest fee is found through Guest_Opslno and falls under Opc_Guest.
            sSQL = sSQL + " Where Patsurgery.Guest_Opslno = Opbillmast.Opc_Slno"
            sSQL = sSQL + " And   Procategory.Pc_Code = Opparam.Opc_Guest"
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_Guest,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   patient.pt_no = Opbillmast.pt_no"
            sSQL = sSQL + " And   Opbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Nvl(Opbillmast.Opn_Cancel,'N') <> 'C'"
            sSQL = sSQL + " And   Opbillmast.Opc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Opbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Opbillmast.Opd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Opbillmast.Opd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'OP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            ' As on the IP side, the anesthesia fee carries a discount but a tax of 0.
            sSQL = sSQL + " (Nvl(Srn_Antest,0)) Grossamt,Nvl(Srn_Antdis,0) Discount,"
            sSQL = sSQL + " (0) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Opbillmast.OP_VISTNO visitNo,Opbillmast.OP_NO billno,Opbillmast.OPD_DATE billdate "
            sSQL = sSQL + " From Opbillmast,Patsurgery,Opparam,Procategory,doctor,speciality,patient"
            ' The anesthesia fee is found through Antest_Opslno and falls under Opc_Anest.
            sSQL = sSQL + " Where Patsurgery.Antest_Opslno = Opbillmast.Opc_Slno"
            sSQL = sSQL + " And   Procategory.Pc_Code = Opparam.Opc_Anest"
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_Antest,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   patient.pt_no = Opbillmast.pt_no"
            sSQL = sSQL + " And   Opbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Nvl(Opbillmast.Opn_Cancel,'N') <> 'C'"
            sSQL = sSQL + " And   Opbillmast.Opc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Opbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Opbillmast.Opd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Opbillmast.Opd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'OP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            sSQL = sSQL + " (Nvl(Srn_Antest2,0)) Grossamt,0 Discount,"
            sSQL = sSQL + " (0) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Opbillmast.OP_VISTNO visitNo,Opbillmast.OP_NO billno,Opbillmast.OPD_DATE billdate "
            sSQL = sSQL + " From Opbillmast,Patsurgery,Opparam,Procategory,doctor,speciality,patient"
            ' The second anesthesia fee is found through Antest2_Opslno and falls under
            ' Opc_Anest2.
            sSQL = sSQL + " Where Patsurgery.Antest2_Opslno = Opbillmast.Opc_Slno"
            sSQL = sSQL + " And   Procategory.Pc_Code = Opparam.Opc_Anest2"
            sSQL = sSQL + " And   Nvl(Patsurgery.Srn_Antest2,0) > 0"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   patient.pt_no = Opbillmast.pt_no"
            sSQL = sSQL + " And   Opbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Nvl(Opbillmast.Opn_Cancel,'N') <> 'C'"
            sSQL = sSQL + " And   Opbillmast.Opc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Opbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Opbillmast.Opd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Opbillmast.Opd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"


            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'OP' Type,Prodescription.Pd_Code Pc_Code,Prodescription.Pdc_Desc Pcc_Desc,"
            ' This uses the same add-back as the IP sundries: net 900 plus discount 100 gives
            ' Grossamt 1000.
            sSQL = sSQL + " ( (Nvl(Patsurother.Pdn_Amount,0) + Nvl(Patsurother.Srn_Discount,0)) ) Grossamt,"
            sSQL = sSQL + " Nvl(Srn_Discount,0) Discount,"
            sSQL = sSQL + " (Nvl(Patsurother.Psn_Tottax,0)) Taxamt,"
            sSQL = sSQL + " 0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Opbillmast.OP_VISTNO visitNo,Opbillmast.OP_NO billno,Opbillmast.OPD_DATE billdate "
            sSQL = sSQL + " From Opbillmast,Patsurgery,Procategory,Patsurother,Prodescription,Progroup,doctor,speciality,patient"
            ' OP sundry items link straight to the OP bill by Opc_Slno. Patsurgery is joined
            ' only for its cancel flag.
            sSQL = sSQL + " Where Patsurother.Opc_Slno = Opbillmast.Opc_Slno"
            sSQL = sSQL + " And   Patsurother.Sr_Slno = Patsurgery.Sr_Slno"
            sSQL = sSQL + " And   Patsurother.Pd_Code = Prodescription.Pd_Code"
            sSQL = sSQL + " And   Prodescription.Pg_Code = Progroup.Pg_Code"
            sSQL = sSQL + " And   Procategory.Pc_Code = Progroup.Pc_Code"
            ' The sundry item's own cancel flag is checked, along with the surgery's flag further
            ' down.
            sSQL = sSQL + " And   Nvl(Patsurother.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   patient.pt_no = Opbillmast.pt_no"
            sSQL = sSQL + " And   Opbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Nvl(Opbillmast.Opn_Cancel,'N') <> 'C'"
            sSQL = sSQL + " And   Opbillmast.Opc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Opbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Opbillmast.Opd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Opbillmast.Opd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'OP' Type,Procategory.Pc_Code,Procategory.Pcc_Desc,"
            ' OP surgery detail rows report Srn_Amount as stored, with their discount and tax.
            sSQL = sSQL + " (Nvl(Patsurdetl.Srn_Amount,0)) Grossamt,Nvl(Srn_Discount,0) Discount,"
            sSQL = sSQL + " (Nvl(Patsurdetl.Psn_Tottax,0)) Taxamt,0 Billcredit,0 Billdiscount,"
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Opbillmast.OP_VISTNO visitNo,Opbillmast.OP_NO billno,Opbillmast.OPD_DATE billdate "
            sSQL = sSQL + " From Opbillmast,Patsurgery,Procategory,Patsurdetl,doctor,speciality,patient"
            ' Detail rows carry their own OP bill link, Opc_Slno, so they are reported under the
            ' OP bill they were billed on.
            sSQL = sSQL + " Where Patsurdetl.Opc_Slno = Opbillmast.Opc_Slno"
            sSQL = sSQL + " And   Patsurdetl.Sr_Slno = Patsurgery.Sr_Slno"
            ' The category comes from the detail row's own Pc_Code.
            sSQL = sSQL + " And   Procategory.Pc_Code = Patsurdetl.Pc_Code"
            sSQL = sSQL + " And   Nvl(Patsurgery.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   patient.pt_no = Opbillmast.pt_no"
            sSQL = sSQL + " And   Opbillmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Nvl(Opbillmast.Opn_Cancel,'N') <> 'C'"
            ' The detail row's cancel flag is tested alongside the surgery's and the OP bill's.
            sSQL = sSQL + " And   Nvl(Patsurdetl.Src_Cancel,'N') = 'N'"
            sSQL = sSQL + " And   Opbillmast.Opc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Opbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Opbillmast.Opd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Opbillmast.Opd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            sSQL = sSQL + " Select 'OP' Type,Prodescription.Pd_Code Pc_Code,Prodescription.Pdc_Desc Pcc_Desc,"
            ' OP item-bill lines use the same gross and tax formulas as the IP item-bill branch.
            sSQL = sSQL + " ( (Billdetl.Pdn_Rate * Pdn_Qty)) Grossamt,Nvl(Billdetl.Bmn_Disamt,0) Discount,"
            sSQL = sSQL + " (Nvl(Billdetl.Bdn_Tottax,0) + Nvl(Billdetl.Bdn_Totcess,0)) Taxamt,"
            sSQL = sSQL + " 0 Billcredit,0 Billdiscount,"
            ' Here visitNo is Billmast.vsc_slno, where the IP item-bill branch uses ip_no.
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Billmast.vsc_slno visitNo,Billmast.BM_NO billno,Billmast.BMD_DATE billdate "
            sSQL = sSQL + " From Billdetl,Billmast,Prodescription,Progroup,Procategory,Opbillmast,Faparam,doctor,speciality,patient"
            sSQL = sSQL + " Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno"
            ' OP item bills are tied to an OP bill through Billdetl.Opc_Slno and filtered by
            ' that OP bill's unit and date.
            sSQL = sSQL + " And   Billdetl.Opc_Slno = Opbillmast.Opc_Slno"
            sSQL = sSQL + " And   Billdetl.Pd_Code = Prodescription.Pd_Code"
            sSQL = sSQL + " And   Prodescription.Pg_Code = Progroup.Pg_Code"
            sSQL = sSQL + " And   Procategory.Pc_Code = Progroup.Pc_Code"
            ' The posting flag is read for the OP bill's unit, not for the item bill's unit.
            sSQL = sSQL + " And   Opbillmast.Mh_Code = Faparam.Mh_Code"
            sSQL = sSQL + " And   patient.pt_no = Billmast.pt_no"
            sSQL = sSQL + " And   Billmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            sSQL = sSQL + " And   Nvl(Billmast.Bmc_Cancel,'N') = 'N'"
            ' Same routing as the IP branch. OP credit bills (Bmc_Cacr 'O') appear here only
            ' while the flag is 'N' and move to the 'Billing' branch when it is 'Y'.
            sSQL = sSQL + " And   Nvl(Faparam.Pac_Opipcrposting,'N') = 'N'"
            sSQL = sSQL + " And   Nvl(Opbillmast.Opn_Cancel,'N') <> 'C'"
            ' Only item bills of mode 'O' are taken here.
            sSQL = sSQL + " And   Billmast.Bmc_Cacr = 'O'"
            ' The C, R, M mode test applies to the linked OP bill, while the item bill itself must
            ' be 'O'.
            sSQL = sSQL + " And   Opbillmast.Opc_Cacr In ('C','R','M')"
            sSQL = sSQL + " And   Opbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Opbillmast.Opd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Opbillmast.Opd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"


            sSQL = sSQL + " Union All"
            ' This branch is filtered by Billmast's own unit and date and is not tied to any
            ' discharge or OP bill. Every qualifying item bill line shows up here under its own
            ' bill date.
            sSQL = sSQL + " Select 'Billing' Type,Prodescription.Pd_Code Pc_Code,Prodescription.Pdc_Desc Pcc_Desc,"
            sSQL = sSQL + " ( (Billdetl.Pdn_Rate * Pdn_Qty)) Grossamt,Nvl(Billdetl.Bmn_Disamt,0) Discount,"
            sSQL = sSQL + " (Nvl(Billdetl.Bdn_Tottax,0) + Nvl(Billdetl.Bdn_Totcess,0)) Taxamt,"
            ' Billcredit equals the line gross only for modes 'I' and 'O'. Those modes reach
            ' this branch only when the flag is 'Y'. For any other mode this Decode has no
            ' default and yields null.
            sSQL = sSQL + " (Decode(Billmast.Bmc_Cacr,'I', (Billdetl.Pdn_Rate * Pdn_Qty),'O', (Billdetl.Pdn_Rate * Pdn_Qty)) ) Billcredit,"
            ' Billdiscount also has no default, so it is null for modes C, R and M, while it
            ' carries the line discount for 'I' and 'O'.
            sSQL = sSQL + " (Decode(Billmast.Bmc_Cacr,'I',Nvl(Billdetl.Bmn_Disamt,0),'O',Nvl(Billdetl.Bmn_Disamt,0)) ) Billdiscount,"
            ' visitNo, billno and billdate all come from the item bill itself.
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Billmast.vsc_slno visitNo,Billmast.BM_NO billno,Billmast.BMD_DATE billdate  "
            sSQL = sSQL + " From Billmast,Billdetl,Prodescription,Progroup,Procategory,Faparam,doctor,speciality,patient"
            sSQL = sSQL + " Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno"
            sSQL = sSQL + " And   Billdetl.Pd_Code = Prodescription.Pd_Code"
            sSQL = sSQL + " And   Prodescription.Pg_Code = Progroup.Pg_Code"
            sSQL = sSQL + " And   Progroup.Pc_Code = Procategory.Pc_Code"
            ' The posting flag is read for the item bill's own unit.
            sSQL = sSQL + " And   Billmast.Mh_Code = Faparam.Mh_Code"
            sSQL = sSQL + " And   patient.pt_no = Billmast.pt_no"
            sSQL = sSQL + " And   Billmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            ' Only the value 'C' excludes a bill here. The IP and OP billing branches keep
            ' only 'N' or null.
            sSQL = sSQL + " And   Nvl(Billmast.Bmc_Cancel,'N') <> 'C'"
            ' For example, flag 'N' with mode 'C' is kept, and flag 'N' with mode 'I' is dropped
            ' here because the IP item-bill branch reports it. Flag 'Y' with mode 'O' is kept with
            ' Billcredit equal to gross. A flag value other than 'N' or 'Y' matches neither arm,
            ' so that unit's bills are left out here.
            sSQL = sSQL + " And   ((Nvl(Faparam.Pac_Opipcrposting,'N') = 'N'"
            sSQL = sSQL + " And   Billmast.Bmc_Cacr In ('C','R','M'))"
            sSQL = sSQL + " Or    (Nvl(Faparam.Pac_Opipcrposting,'N') = 'Y'"
            sSQL = sSQL + " And   Billmast.Bmc_Cacr In ('C','R','M','I','O')))"
            ' The unit list and the date range are tested on Billmast, using Bmd_Date.
            sSQL = sSQL + " And   Billmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Billmast.Bmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Billmast.Bmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            ' Receipts are reported by their own unit and receipt date, with the procedure code in
            ' the Pc_Code column.
            sSQL = sSQL + " Select 'Registration' Type,Prodescription.Pd_Code Pc_Code,Prodescription.Pdc_Desc Pcc_Desc,"
            ' Same add-back as surgery sundries: net 450 + discount 50 gives Grossamt 500 and
            ' Discount 50.
            sSQL = sSQL + " (Nvl(Receiptdetl.Rpn_Netamt,0) + Nvl(Receiptdetl.Rpn_Disamt,0)) Grossamt,"
            sSQL = sSQL + " Nvl(Receiptdetl.Rpn_Disamt,0) Discount,"
            sSQL = sSQL + " (Nvl(Receiptdetl.Rpn_Tottax,0)) Taxamt,"
            ' Billcredit is the receipt's gross only for mode 'O' and null otherwise.
            ' Billdiscount on the next line falls back to 0 instead.
            sSQL = sSQL + " (Decode(Receiptmast.Rpc_Cacr,'O',Nvl(Receiptdetl.Rpn_Netamt,0) + Nvl(Receiptdetl.Rpn_Disamt,0)) ) Billcredit,"
            sSQL = sSQL + " (Decode(Receiptmast.Rpc_Cacr,'O',Nvl(Receiptdetl.Rpn_Disamt,0),0)) As Billdiscount,"
            ' visitNo is the receipt's vsc_slno, billno the receipt number and billdate the
            ' receipt date.
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Receiptmast.vsc_slno visitNo,Receiptmast.RP_NO billno,Receiptmast.RPD_DATE billdate  "
            sSQL = sSQL + " From Receiptdetl,Receiptmast,Prodescription,Progroup,Procategory,Faparam,doctor,speciality,patient"
            sSQL = sSQL + " Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno"
            sSQL = sSQL + " And   Receiptdetl.Pd_Code = Prodescription.Pd_Code"
            sSQL = sSQL + " And   Prodescription.Pg_Code = Progroup.Pg_Code"
            sSQL = sSQL + " And   Procategory.Pc_Code = Progroup.Pc_Code"
            ' The posting flag is read for the receipt's unit.
            sSQL = sSQL + " And   Receiptmast.Mh_Code = Faparam.Mh_Code"
            sSQL = sSQL + " And   patient.pt_no = Receiptmast.pt_no"
            sSQL = sSQL + " And   Receiptmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            ' Only the value 'C' excludes a receipt here; the parentheses do not change the test.
            sSQL = sSQL + " And   ( Nvl(Receiptmast.Rpc_Cancel,'N') <> 'C' )"
            ' Receipts follow the same routing. 'O' receipts are included here only when the
            ' flag is 'Y'. While it is 'N', they come from the last OP branch instead.
            sSQL = sSQL + " And   ((Nvl(Faparam.Pac_Opipcrposting,'N') = 'N'"
            sSQL = sSQL + " And   Receiptmast.Rpc_Cacr In ('C','R','M'))"
            ' Under 'Y', receipts of mode 'I' are also accepted. Under 'N', an 'I' receipt passes
            ' neither this branch nor the last OP branch, which takes only 'O'.
            sSQL = sSQL + " Or    (Nvl(Faparam.Pac_Opipcrposting,'N') = 'Y'"
            sSQL = sSQL + " And   Receiptmast.Rpc_Cacr In ('C','R','M','I','O')))"
            ' The unit list is tested on Receiptmast, so a receipt counts under its own unit.
            sSQL = sSQL + " And   Receiptmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Receiptmast.Rpd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Receiptmast.Rpd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            sSQL = sSQL + " Union All"
            ' The last branch is typed 'OP' and takes receipt lines that are linked to an OP bill.
            sSQL = sSQL + " Select 'OP' Type,Prodescription.Pd_Code Pc_Code,Prodescription.Pdc_Desc Pcc_Desc,"
            sSQL = sSQL + " (Nvl(Receiptdetl.Rpn_Netamt,0) + Nvl(Receiptdetl.Rpn_Disamt,0)) Grossamt,Nvl(Receiptdetl.Rpn_Disamt,0) Discount,"
            sSQL = sSQL + " (Nvl(Receiptdetl.Rpn_Tottax,0)) Taxamt,"
            sSQL = sSQL + " 0 Billcredit,0 Billdiscount,"
            ' billno and billdate come from the receipt, while the range filter below uses the OP
            ' bill's date.
            sSQL = sSQL + " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Receiptmast.vsc_slno visitNo,Receiptmast.RP_NO billno,Receiptmast.RPD_DATE billdate "
            sSQL = sSQL + " From Receiptdetl,Receiptmast,Prodescription,Progroup,Procategory,Opbillmast,Faparam,doctor,speciality,patient"
            sSQL = sSQL + " Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno"
            ' Receipt lines without an Opc_Slno link to an OP bill never appear in this branch.
            sSQL = sSQL + " And   Receiptdetl.Opc_Slno = Opbillmast.Opc_Slno"
            sSQL = sSQL + " And   Receiptdetl.Pd_Code = Prodescription.Pd_Code"
            sSQL = sSQL + " And   Prodescription.Pg_Code = Progroup.Pg_Code"
            sSQL = sSQL + " And   Procategory.Pc_Code = Progroup.Pc_Code"
            ' The posting flag is read for the OP bill's unit here.
            sSQL = sSQL + " And   Opbillmast.Mh_Code = Faparam.Mh_Code"
            sSQL = sSQL + " And   patient.pt_no = Receiptmast.pt_no"
            sSQL = sSQL + " And   Receiptmast.do_code = doctor.do_Code"
            sSQL = sSQL + " And   speciality.sp_Code = doctor.sp_Code"
            ' Only receipts whose cancel flag is null pass here. The 'Registration' branch
            ' excludes only the value 'C'.
            sSQL = sSQL + " And   Receiptmast.Rpc_Cancel Is Null"
            sSQL = sSQL + " And   Nvl(Opbillmast.Opn_Cancel,'N') <> 'C'"
            ' This branch takes 'O' receipts only while the flag is 'N', the complement of the
            ' 'Registration' branch. It filters by the OP bill date, not the receipt date.
            sSQL = sSQL + " And   Nvl(Faparam.Pac_Opipcrposting,'N') = 'N'"
            sSQL = sSQL + " And   Receiptmast.Rpc_Cacr = 'O'"
            ' The C, R, M mode test applies to the linked OP bill, while the receipt itself must
            ' be 'O'.
            sSQL = sSQL + " And   Opbillmast.Opc_Cacr In ('C','R','M')"
            ' This is the final unit-list call. Its markers are the last unit markers in the text,
            ' and only the vendor marker follows them.
            sSQL = sSQL + " And   Opbillmast.Mh_Code In (" & AddInListParameters(oCommand, sMhCode) & ")"
            sSQL = sSQL + " And   Opbillmast.Opd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            sSQL = sSQL + " And   Opbillmast.Opd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"

            ' The doctor filter is applied once to the whole union rather than in each branch,
            ' so every branch must return do_code. A row is kept only if its doctor's
            ' speciality belongs to a department that APIMASTERMAP maps to the vendor code. A
            ' row whose do_code is null never matches IN and is dropped.
            sSQL = sSQL + " ) where do_code in (select do_code from doctor where sp_code in (select sp_code from department,speciality,APIMASTERMAP "
            ' APC_MAPCODE = ? is the single vendor marker. Mapping rows with that code give
            ' department codes, those departments give specialities, and those specialities give
            ' the doctors whose rows are kept.
            sSQL = sSQL + " where department.dp_code=speciality.dp_code and APIMASTERMAP.APC_MEDIWAREMASTERCODE=department.dp_code and APC_MAPCODE=?))"

            ' The text is assigned only once it is complete. At execution the number of "?"
            ' markers must equal the number of bound values, or the provider fails and Catch
            ' returns the empty table.
            oCommand.CommandText = sSQL
            ' The vendor marker is the last "?" in the finished text, so this parameter must
            ' be added after every unit-code parameter. The total bound is 30 × units + 1, or
            ' 32 × units + 1 with room rent. With 3 unit codes that is 91 or 97 parameters.
            oCommand.Parameters.AddWithValue("?", sVendor)

            ' Load reads every row before the reader is disposed. The table stays usable after
            ' the connection closes in Finally.
            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                ' All branches and the outer filter run as one statement, so an error in any
                ' branch fails the whole report.
                oDataTable.Load(oDataReader)
            End Using
            ' The columns arrive with the aliases of the first branch, so callers read Grossamt,
            ' Billcredit and the others by those names.
            Return oDataTable

        Catch ex As Exception
            ' The log line reads the current request's RawUrl through HttpContext.Current, so
            ' it expects to run inside an ASP.NET request.
            oAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure returns the same table object as success, so an empty table can mean
            ' either no matching rows or an error that was logged above.
            Return oDataTable
        Finally
            ' Runs on both success and failure. Disposing the connection also closes it.
            oCommand.Dispose()
            ' The command is disposed before the connection it uses.
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a list of unit codes into positional OLE DB markers and binds one parameter per
    ''' code, in the same order as the markers it returns. OLE DB matches "?" by position, not
    ''' by name, so this must be called at the exact point where its text is appended to the
    ''' SQL. Calling it earlier or later, or reordering the appends, shifts every later value
    ''' onto the wrong marker.
    ''' </summary>
    Private Function AddInListParameters(ByVal oCommand As OleDbCommand, ByVal sValues As String) As String
        ' A null list is treated like an empty one and still yields one marker bound to an
        ' empty value. The IN list therefore always has at least one marker and never renders
        ' as an empty "In ()", which Oracle would reject.
        If sValues Is Nothing Then sValues = ""
        ' The list is split on the three-character separator quote-comma-quote, so the input
        ' is expected in the form A','B','C, which gives A, B and C. Values are neither
        ' trimmed nor unquoted, so any surrounding quote stays part of the first or last
        ' value.
        Dim aValues() As String = sValues.Split(New String() {"','"}, StringSplitOptions.None)
        ' A VB array bound is the last index, not the length, so Length - 1 gives exactly one
        ' slot per value.
        Dim aMarkers(aValues.Length - 1) As String
        ' For example, "01','02" splits into "01" and "02", binds them in that order and returns
        ' "?,?". An empty input gives one empty value and a single "?".
        For i As Integer = 0 To aValues.Length - 1
            ' Each value is bound as a String, so unit codes are compared as text. The "?" name
            ' plays no part in binding; only the order of addition does.
            oCommand.Parameters.AddWithValue("?", aValues(i))
            ' Each marker is added in step with its value, so the marker count always equals the
            ' number of values bound in this call.
            aMarkers(i) = "?"
        Next
        ' The markers are joined with bare commas. The caller wraps them in "In (" and ")" at the
        ' point where it appends them.
        Return String.Join(",", aMarkers)
    End Function


End Class
