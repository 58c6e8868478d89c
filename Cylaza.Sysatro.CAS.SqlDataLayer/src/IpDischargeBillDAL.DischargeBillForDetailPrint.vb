' Builds one long SQL statement that gathers the charges, refunds and returns of one inpatient
' discharge and loads them into a DataTable for printing. A few scalar lookups on one shared
' command first read hospital settings and the admission's scheme code. The parameters are then
' cleared, and a chain of UNION ALL branches, one per source, is appended piece by piece, each
' piece followed at once by the values for its "?" marks. An outer select wraps the union and
' either passes lines through, collapses them for a package, or totals them per tax code, before
' one reader fills the table.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class IpDischargeBillDAL

#Region "BillPrinting"
 ''' <summary>
 ''' Returns one DataTable of discharge-bill lines for admission ipNo and discharge serial dmcSlno.
 ''' Each line gives gross, discount and net, plus the insured share (SchemeYptpay), the patient
 ''' share (Ptpay), the non-insured share (Noninsurd), the co-pay (Copay) and the tax split. topUp
 ''' "TC" keeps only scheme-covered lines. "NI" keeps only non-scheme lines. "OC" keeps every line
 ''' but moves the whole tax of non-scheme lines into Tottaxcr. sTax "Y" turns the result into a
 ''' per-tax-code summary instead of item lines. A non-empty pkCode limits the bill to that package.
 ''' If anything throws, the error is logged and the function returns Nothing, so callers must allow
 ''' for that.
 ''' </summary>
 Public Function DischargeBillForDetailPrint(ByVal dmcSlno As String, ByVal ipNo As String, ByVal topUp As String, ByVal sSplit As String, Optional ByVal showBatch As Boolean = False, Optional ByVal bMedicineHead As Boolean = False, Optional ByVal bSingleSurgeryHead As Boolean = False, Optional ByVal pkCode As String = "", Optional ByVal sHideDisbillHead As String = "N", Optional ByVal sTax As String = "N", Optional ByVal sOrderby As String = "", Optional ByVal sDocnameInVisitOnly As Boolean = False, Optional ByVal bBystander As Boolean = False, Optional ByVal bShowBillingPackage As Boolean = False, Optional ByVal bShowOnlyCreditPay As Boolean = False, Optional ByVal bShowBystanderInBed As Boolean = False) As DataTable
        ' Created before Try because the Catch block uses it to write the error log, so it must
        ' exist whichever step fails.
        Dim ObjAppSettings As New AppSettings
        ' Created empty before Try and filled only by the Load call at the end. On failure it is
        ' dropped and the caller gets Nothing, never a partly loaded table.
        Dim oDt As DataTable
        ' One command object serves every query in turn: the setting lookups and then the main
        ' statement. Each use replaces CommandText and clears Parameters first, so no value bound
        ' for an earlier lookup is carried into the next statement.
        Dim OcmdRecords As OleDbCommand
        ' Declared outside Try so that Finally can dispose it even when the connection string is
        ' bad or Open throws.
        Dim oConnection As New OleDbConnection
        OcmdRecords = New OleDbCommand
        oDt = New DataTable
        ' Scheme code of the admission. It is bound into the Schemedetl outer joins of the
        ' service, bill and refund branches, so scheme descriptions, short codes and scheme CPT
        ' codes come from this scheme only. It never decides which lines appear. That is done by
        ' each line's own scheme flag.
        Dim sSchemeCode As String
        Dim strSQL As String = ""
        sSchemeCode = ""
        ' Head name used only by the per-outlet pharmacy and return branches (sSplit other than
        ' "N") for items not flagged as medicine. The bMedicineHead lookup below may replace it
        ' with the configured medicine category name.
        Dim sCategory As String = "CONSUMABLES"
        ' Code prefix put before the outlet code in the per-outlet branches. It is written into
        ' the SQL text as a literal rather than bound, so no placeholder or AddWithValue call
        ' exists for it.
        Dim sCode As String = "2"
        ' Starts at "N" and is overwritten by the Ipc_Taxwithslab lookup. Only the room rent
        ' branch reads it.
        Dim tax As String = "N"
        Try
            ' The pastry user from settings is put in front of the canteen bill table name in the
            ' canteen branch further down.
            sPastryUser = ObjAppSettings.GetPastryUser
            oConnection.ConnectionString = ObjAppSettings.GetConnectionString
            ' The connection stays open for all lookups and the main query. Finally disposes it
            ' whether the method returns or fails.
            oConnection.Open()
            OcmdRecords.Connection = oConnection
            Dim s1 As Object
            ' IPC_PASTRY decides further down whether unpaid canteen bills are added to the bill.
            ' s1 is left as an Object, so a missing row simply fails the "Y" test.
            strSQL = " select NVL(IPC_PASTRY,'N') IPC_PASTRY from ipparam where Mh_Code = ? "
            OcmdRecords.CommandText = strSQL
            OcmdRecords.Parameters.Clear()
            ' Concatenating with "" binds a missing HoCode session entry as a string instead of
            ' raising an exception here. Every later HoCode binding in this function uses the same
            ' form, except the next lookup.
            OcmdRecords.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))
            s1 = OcmdRecords.ExecuteScalar

            ' The tax-with-slab flag only changes how room rent heads are coded and named. It has
            ' no effect on any amount.
            strSQL = "Select Nvl(Ipparam.Ipc_Taxwithslab,'N') Ipc_Taxwithslab From Ipparam Where Mh_Code = ?"
            OcmdRecords.CommandText = strSQL
            OcmdRecords.Parameters.Clear()
            ' Unlike the other HoCode bindings, ToString is called on the session value directly,
            ' so a missing HoCode entry throws at this point. The Catch block logs it, and the
            ' function returns Nothing before any bill SQL is built.
            OcmdRecords.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            ' ExecuteScalar returns an Object that VB converts implicitly to String. If no Ipparam
            ' row matches, tax becomes Nothing, which never equals "Y", so rent is coded without
            ' the taxable split.
            tax = OcmdRecords.ExecuteScalar

            ' With bMedicineHead, every pharmacy item is grouped under the category named by
            ' Ipc_Medccode, with outlet code prefix "1". Without it, the defaults "CONSUMABLES"
            ' and "2" apply, and items flagged as medicine go under "1". If no category row is
            ' found, ExecuteScalar & "" leaves sCategory empty rather than Nothing.
            If bMedicineHead = True Then
                strSQL = "Select Pcc_Desc From Ipparam,Procategory Where Ipc_Medccode = Procategory.Pc_Code And Ipparam.Mh_Code = ?"
                OcmdRecords.CommandText = strSQL
                OcmdRecords.Parameters.Clear()
                OcmdRecords.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))
                sCategory = OcmdRecords.ExecuteScalar & ""
                ' With sCode "1", medicine-flagged and other items of one outlet get the same
                ' Pc_Code. Each outlet then yields a single pharmacy head instead of one for
                ' medicines and one for the rest. For example, outlet "05" gives "105" for every
                ' item.
                sCode = "1"
            End If

            ' A missing scheme comes back as "N". A missing admission row comes back as Nothing,
            ' which fails the "N" test and becomes "" when bound below.
            strSQL = "Select Nvl(Sc_Code,'N') From Ipadmiss Where Ip_No = ?"
            OcmdRecords.CommandText = strSQL
            OcmdRecords.Parameters.Clear()
            OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
            sSchemeCode = OcmdRecords.ExecuteScalar

            ' The Nvl placeholder "N" is cleared so it is never bound as a scheme code in the
            ' Schemedetl outer joins.
            If sSchemeCode = "N" Then
                sSchemeCode = ""
            End If

            ' From here on every "?" is positional, because OLE DB binds by order and not by name.
            ' Each branch adds its parameters right after appending the text that holds its
            ' placeholders. The order of AddWithValue calls must follow the order the "?" marks
            ' appear in the final string, including the optional pkCode and HoCode ones. Moving a
            ' block, or a filter inside a block, without moving its AddWithValue shifts every
            ' value after it onto the wrong placeholder.
            OcmdRecords.Parameters.Clear()

            ' Three outer shapes wrap the same union. With no tax summary and no package, every
            ' column passes through, and Taxable is worked out per line. With a package, lines
            ' collapse into one row per type, description and date. With sTax "Y", only taxable
            ' totals per tax code are kept. The closing Group By and Order By near the end must
            ' match the shape chosen here.
            If sTax = "N" Then
                ' The package shape returns far fewer columns and relies on the Group By written
                ' after the union under the same pkCode test, so the two tests must change
                ' together.
                If pkCode = "" Then
                    ' Orgdate turns the dd/MM/yyyy text back into a date so that Order By sorts by
                    ' calendar date. Sorting the Billdate text would order by day of the month
                    ' first. Billdate stays as text for printing. Every column named here must
                    ' exist, under the first branch's names, in the union below.
                    strSQL = "Select Billmode,Pcn_Order,Pc_Code,Pcc_Desc,Pdc_Desc,Type,Scheme_Desc,Pdc_Descorg,  Short_Code,Scheme_Cptcode,To_Date(Billdate,'dd/MM/yyyy') Orgdate,Billperiod,Billdate,Qty,Loose,Actloose,Cpt_Code,Rate,Gross,Discount,Netamount,SchemeYptpay,Ptpay, Noninsurd,Copay,Rpc_Scheme,Taxonnet,Tx_Code,Txc_Desc,Taxper, Tottax,Sgst,Cgst,Tottaxch,Tottaxcr,Pk_Code,Decode(Taxonnet,'Y',Netamount,Gross) Taxable,Mastpkcode,ITC_BATCHNO,ITD_EXPDATE From ( "
                Else
                    ' This shape returns no amount columns, only what was given, when, and how
                    ' many. Qty is both a grouping key and selected: surgeries (Type "3") show 1,
                    ' service lines (Type "1") keep their own Qty, and other types sum it. So two
                    ' pharmacy rows of one item and date, each with quantity 2, become one row
                    ' with Qty 4. Loose and Actloose follow the same pattern but are 0 for Types
                    ' "3" and "1".
                    strSQL = "Select Type, Initcap(Decode(Type,'3',Pcc_Desc,Pdc_Desc)) Pdc_Desc,Pdc_Descorg, To_Date(Billdate,'dd/MM/yyyy') Orgdate, Billdate, Decode(Type,'3',1,'1',Qty,Sum(Qty)) Qty, " & _
                                     "Decode(Type,'3',0,'1',0,Sum(Loose)) Loose, Decode(Type,'3',0,'1',0,Sum(Actloose)) Actloose From ( "
                End If
            Else
                ' Taxable is net when Taxonnet is "Y" and gross otherwise. For example, gross 1000
                ' with discount 100 gives taxable 900 when tax is on net, and 1000 when it is not.
                ' Each branch also adds a "tax code is not null" filter when sTax is "Y", so only
                ' taxed lines reach this sum.
                strSQL = "Select Sum(Decode(Taxonnet,'Y',Netamount,Gross)) Taxable,Taxonnet,Taxper,Tx_Code,Txc_Desc, Sum(Tottax) Tottax,Sum(Sgst) Sgst,Sum(Cgst) Cgst,Sum(Tottaxch) Tottaxch,Sum(Tottaxcr) Tottaxcr From ( "
            End If

            ' All branches of this UNION ALL are matched by column position, not by name. The
            ' names come from this first branch, which is why the outer select can use Netamount
            ' even where a later branch calls the column Net. Every branch must yield the same
            ' columns in the same order, ending with Pk_Code, Mastpkcode, ITC_BATCHNO and
            ' ITD_EXPDATE. Any column added here must be added at the same position in every
            ' branch and in the outer select lists.
            strSQL = strSQL & "Select '1' BillMode, "
            ' Services use the discharge bill head unless sHideDisbillHead is "Y". When a head is
            ' mapped to the category, the head's order, its code prefixed "HD" and its name
            ' replace the category's. Lines from several categories in one head therefore group
            ' and sort together.
            If sHideDisbillHead = "Y" Then
                ' Without heads, each category prints under its own code and name and sorts by its
                ' own Pcn_Order.
                strSQL = strSQL & "  Procategory.Pcn_Order, " & _
                                  "  Procategory.Pc_Code Pc_Code, " & _
                                  "  Procategory.Pcc_Desc Pcc_Desc, "
            Else
                ' Worked example: a category with order 5 is mapped to head code 7, named ROOM
                ' CHARGES, with order 2. It sorts at 2, with Pc_Code "HD7" and the head's name. An
                ' unmapped category keeps order 5 and its own code and name. A mapped head with
                ' order 0 keeps the head's code and name but takes the category's order 5, because
                ' order and name are tested separately.
                strSQL = strSQL & "  Decode(Nvl(Disbillheadmast.Hd_Order,0),0,Nvl(Procategory.Pcn_Order,0),Nvl(Disbillheadmast.Hd_Order,0)) Pcn_Order, " & _
                                  "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pc_Code,'HD' || Disbillheadmast.Hd_Code) Pc_Code, " & _
                                  "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pcc_Desc,Disbillheadmast.Hd_Name) Pcc_Desc, "
            End If
            ' Type "1" marks ordinary item lines. When sOrderby is not "O", Type is the sort key
            ' after BillMode. These lines then come before pharmacy ("2"), surgery ("3"), package
            ' ("4") and billing-package ("7") lines. Refunds ("5") and returns ("6") already
            ' follow under BillMode "2".
            strSQL = strSQL & _
                     "  '1' Type, "
            ' With sDocnameInVisitOnly set, the doctor's name is left off service lines and
            ' appears only on visit lines.
            If sDocnameInVisitOnly Then
                ' Scheme_Desc follows the same choice, so the item name and the scheme name always
                ' carry the doctor suffix together or not at all.
                strSQL = strSQL & _
                         "  Initcap(Prodescription.Pdc_Desc) Pdc_Desc,   Initcap(Schemedetl.Scheme_Desc) Scheme_Desc, "
            Else
                ' Example: item "X-RAY CHEST" ordered by doctor "A B" prints as "X-Ray Chest-Dr.A
                ' B" after Initcap. Doctor is an inner join below, so a service row appears only
                ' when its Do_Code matches a doctor row.
                strSQL = strSQL & _
                         "  Initcap((Prodescription.Pdc_Desc)   ||'-'   ||'Dr.'   || Doctor.Doc_Name) Pdc_Desc,   Initcap((Schemedetl.Scheme_Desc)  ||'-'   ||'Dr.'   || Doctor.Doc_Name) Scheme_Desc, "
            End If

            ' Worked example for a service line: quantity 2 at rate 500 with discount 100 gives
            ' gross 1000 and net 900. With no scheme, Ptpay and Noninsurd are both 900 and Copay
            ' is 0. With a scheme, Ptpay and Copay carry only the stored co-payment.
            strSQL = strSQL & _
                     "  Initcap(Prodescription.Pdc_Desc) Pdc_Descorg,   Schemedetl.Short_Code,   Schemedetl.Scheme_Cptcode,   Null Billperiod,   To_Char(Patservice.Svd_Date,'dd/MM/yyyy') Billdate,   Nvl(Patservice.Svn_Qty,0) Qty,   0 Loose,   0 Actloose,   Prodescription. Cpt_Code,   Nvl(Patservice.Svn_Rate,0) Rate,   (Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) Gross,   " & _
                     "(Nvl(Svn_Disamt,0)) Discount,   (((Nvl(Patservice.Svn_Rate,0)                               * Nvl(Patservice.Svn_Qty,0) - Nvl(Svn_Disamt,0)) )) Netamount,  " & _
                     "( DECODE(nvl(rpc_scheme,'Y'),'Y', ( " & _
                     "(nvl(patservice.svn_qty,0) * nvl(patservice.svn_rate,0) ) -  " & _
                     "    nvl(svn_disamt,0)- nvl(patservice.ip_copayment,0)),0 ) ) SchemeYptpay,  " & _
                     "(Decode(Nvl(Rpc_Scheme,'N'),'N',((Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) - Nvl(Svn_Disamt,0)),Nvl(Patservice.Ip_Copayment,0))) Ptpay,   (Decode(Nvl(Rpc_Scheme,'N'),'N',((Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) - Nvl(Svn_Disamt,0)),0)) Noninsurd,   (Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Patservice.Ip_Copayment,0),0)) Copay,   " & _
                     "Nvl(Rpc_Scheme,'N') Rpc_Scheme,Svc_Taxonnet Taxonnet,Nvl(Svn_Taxper,0) Taxper,   Svc_Taxcode Tx_Code,Initcap(Txc_Desc) Txc_Desc,(Nvl(Svn_Tottaxch,0) + Nvl(Svn_Tottaxcr,0)) Tottax,   Nvl(Svn_Taxsplit1,0) Sgst, Nvl(Svn_Taxsplit2,0) Cgst,"
            ' The top-up mode decides where tax is charged. "TC" and the default pass the charged
            ' (Tottaxch) and credited (Tottaxcr) parts through unchanged. "OC" leaves scheme lines
            ' as they are, but on non-scheme lines it zeroes Tottaxch and puts the full tax into
            ' Tottaxcr. For example, a non-scheme line with Tottaxch 10 and Tottaxcr 5 becomes 0
            ' and 15. Every branch below repeats this three-way split on its own tax columns.
            If topUp = "TC" Then
                strSQL = strSQL & "Nvl(Svn_Tottaxch,0) Tottaxch,Nvl(Svn_Tottaxcr,0) Tottaxcr "
            ElseIf topUp = "OC" Then
                strSQL = strSQL & "Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Svn_Tottaxch,0)) Tottaxch,Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Svn_Tottaxch,0) + Nvl(Svn_Tottaxcr,0)),Nvl(Svn_Tottaxcr,0)) Tottaxcr "
            Else
                strSQL = strSQL & "Nvl(Svn_Tottaxch,0) Tottaxch,Nvl(Svn_Tottaxcr,0) Tottaxcr "
            End If
            ' Mastpkcode is null for services. Only the bill branch fills it, and only the
            ' pharmacy and return branches fill the batch columns. The (+) marks make Schemedetl,
            ' the bill head tables and Tax optional, so a service with no scheme entry, no head
            ' mapping or no tax code still appears, with nulls in those columns. Cancelled
            ' services are excluded by the Svc_Cancel null test.
            strSQL = strSQL & ",Patservice.Pk_Code,Null Mastpkcode, null ITC_BATCHNO, null ITD_EXPDATE  " & _
                     "  From Patservice,   Procategory,   Progroup,   Prodescription,   Doctor,   Schemedetl,   Disbillheadmast,   Disbillheaddetl,   Tax " & _
                     "Where Patservice.Pd_Code   = Prodescription.Pd_Code " & _
                     "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                     "And Progroup.Pc_Code       = Procategory.Pc_Code " & _
                     "And Patservice.Do_Code     = Doctor.Do_Code " & _
                     "And Patservice.Ip_No       = ? " & _
                     "And Patservice.Dmc_Slno    = ? " & _
                     "And Schemedetl.Pd_Code(+)  = Prodescription.Pd_Code " & _
                     "And Schemedetl.Sc_Code(+)  = ? " & _
                     "And Disbillheadmast.Hd_Code(+) = Disbillheaddetl.Hd_Code " & _
                     "And Disbillheaddetl.Pc_Code(+) = Procategory.Pc_Code " & _
                     "And Patservice.Svc_Taxcode = Tax.Tx_Code(+) " & _
                     "And Patservice.Svc_Cancel Is Null "
            ' Bound in the order of this branch's marks: Ip_No, then Dmc_Slno, then Sc_Code. If a
            ' filter with a mark is ever placed before Sc_Code in the text, its value must be
            ' added before the scheme code here.
            OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
            OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")
            OcmdRecords.Parameters.AddWithValue("?", sSchemeCode & "")
            If sTax = "Y" Then
                strSQL = strSQL & "And Patservice.Svc_Taxcode Is Not Null "
            End If
            ' With no package asked for, packaged rows are left out. With a package code, only
            ' that package's rows remain. Null Pk_Code is mapped to "N" so the "no package" case
            ' can be tested with an equality check. The same rule is repeated for every source
            ' below.
            If pkCode = "" Then
                strSQL = strSQL & "And Nvl(Patservice.Pk_Code,'N') = 'N' "
            Else
                ' This placeholder comes after the three above in the text, so pkCode is bound
                ' fourth for this branch.
                strSQL = strSQL & "And Nvl(Patservice.Pk_Code,'N') = ? "
                OcmdRecords.Parameters.AddWithValue("?", pkCode)
            End If

            ' Only "TC" and "NI" add a coverage filter. "OC" and every other value keep both
            ' scheme and non-scheme lines, and "OC" differs from the default only in the tax split
            ' above.
            If topUp = "TC" Then
                strSQL = strSQL & "And Nvl(Rpc_Scheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                strSQL = strSQL & "And Nvl(Rpc_Scheme,'N') = 'N' "
            End If

            ' A credit-only bill applies the same scheme filter as "TC". It is skipped when topUp
            ' is already "TC", so the condition is not appended twice.
            If bShowOnlyCreditPay And (topUp <> "TC") Then
                strSQL = strSQL & "And Nvl(Rpc_Scheme,'N') = 'Y' "
            End If

            ' Doctor visits. Unlike services, visits switch to discharge bill heads only when
            ' sHideDisbillHead is "N" and sOrderby is "O". Otherwise they stay under the visit
            ' category.
            strSQL = strSQL & "Union All " & _
                     "Select '1' BillMode, "
            If sHideDisbillHead = "N" And sOrderby = "O" Then
                strSQL = strSQL & "  Decode(Nvl(Disbillheadmast.Hd_Order,0),0,Nvl(Procategory.Pcn_Order,0),Nvl(Disbillheadmast.Hd_Order,0)) Pcn_Order, " & _
                                  "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pc_Code,'HD' || Disbillheadmast.Hd_Code) Pc_Code, " & _
                                  "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pcc_Desc,Disbillheadmast.Hd_Name) Pcc_Desc, "
            Else
                strSQL = strSQL & "  Procategory.Pcn_Order, " & _
                                  "  Procategory.Pc_Code Pc_Code, " & _
                                  "  Procategory.Pcc_Desc Pcc_Desc, "
            End If
            ' Visits are summed per doctor, visit type, date and scheme flag, with Qty fixed at 1.
            ' For example, two visits of one type on one day at 300 and 200 print as one line with
            ' rate and gross 500.
            strSQL = strSQL & "  '1' Type, " & _
                     "  Initcap('Dr.'   || Doctor.Doc_Name ||' ['|| speciality.spc_desc ||']'   ||'-'   ||Visitype.Vsc_Desc) Pdc_Desc, " & _
                     "  Null Scheme_Desc, " & _
                     "  Initcap(Visitype.Vsc_Desc) Pdc_Descorg, " & _
                     "  Null Short_Code, " & _
                     "  Null Scheme_Cptcode, " & _
                     "  Null Billperiod, " & _
                     "  To_Char(Patvisit.Vsd_Date,'dd/MM/yyyy') Billdate, " & _
                     "  1 Qty, " & _
                     "  0 Loose, " & _
                     "  0 Actloose, " & _
                     "  '' Cpt_Code, " & _
                     "  Sum(Nvl(Patvisit.Vsn_Rate,0)) Rate, " & _
                     "  Sum(Nvl(Patvisit.Vsn_Rate,0)) Gross, " & _
                     "  Sum(Nvl(Patvisit.Vsn_Disamt,0)) Discount, " & _
                     "  Sum(((Nvl(Patvisit.Vsn_Rate,0)                               - Nvl(Patvisit.Vsn_Disamt,0)))) Netamount, " & _
                     "  SUM(DECODE(NVL(rpc_scheme, 'Y'),'Y',(NVL(patvisit.vsn_rate, 0) - (NVL(patvisit.vsn_disamt, 0) + NVL(patvisit.vsn_copayment, 0))))) SchemeYptpay, " & _
                     "  Sum(Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patvisit.Vsn_Rate,0) - Nvl(Patvisit.Vsn_Disamt,0)),Nvl(Patvisit.Vsn_Copayment,0))) Ptpay, " & _
                     "  Sum(Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patvisit.Vsn_Rate,0) - Nvl(Patvisit.Vsn_Disamt,0)),0)) Noninsurd, " & _
                     "  Sum(Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Patvisit.Vsn_Copayment,0),0)) Copay, " & _
                     "  Nvl(Rpc_Scheme,'N') Rpc_Scheme,Vsc_Taxonnet Taxonnet,Nvl(Vsn_Taxper,0) Taxper, " & _
                     "  Vsc_Taxcode Tx_Code,Initcap(Txc_Desc) Txc_Desc,Sum(Nvl(Vsn_Tottaxch,0) + Nvl(Vsn_Tottaxcr,0)) Tottax, " & _
                     "  Sum(Nvl(Vsn_Taxsplit1,0)) Sgst,Sum(Nvl(Vsn_Taxsplit2,0)) Cgst,"
            ' Visit tax columns are summed like the visit amounts because this branch is grouped.
            ' The three-way split itself is the same as for services, applied to the Vsn_ columns.
            If topUp = "TC" Then
                strSQL = strSQL & "Sum(Nvl(Vsn_Tottaxch,0)) Tottaxch,Sum(Nvl(Vsn_Tottaxcr,0)) Tottaxcr "
            ElseIf topUp = "OC" Then
                strSQL = strSQL & "Sum(Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Vsn_Tottaxch,0))) Tottaxch,Sum(Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Vsn_Tottaxch,0) + Nvl(Vsn_Tottaxcr,0)),Nvl(Vsn_Tottaxcr,0))) Tottaxcr "
            Else
                strSQL = strSQL & "Sum(Nvl(Vsn_Tottaxch,0)) Tottaxch,Sum(Nvl(Vsn_Tottaxcr,0)) Tottaxcr "
            End If
            strSQL = strSQL & ",Patvisit.Pk_Code,Null Mastpkcode, null ITC_BATCHNO, null ITD_EXPDATE "
            ' Doctor and Speciality are inner joins, so a visit is listed only when its doctor row
            ' and that doctor's speciality row both exist. Ipparam is also an inner join and is
            ' limited to the session's hospital, so with no Ipparam row for HoCode no visits
            ' appear. Tax and the head tables are optional.
            strSQL = strSQL & "  From Patvisit, " & _
                              "  Procategory, " & _
                              "  Ipparam, " & _
                              "  Visitype, " & _
                              "  Doctor,Speciality, " & _
                              "  Disbillheadmast, " & _
                              "  Disbillheaddetl, " & _
                              "  Tax "
            ' The visit category comes from Ipparam.Ipc_Vscode for the session's hospital. That is
            ' why HoCode is bound third here, after ipNo and dmcSlno.
            strSQL = strSQL & "Where Procategory.Pc_Code = Ipparam.Ipc_Vscode " & _
                              "And Patvisit.Ip_No        = ? " & _
                              "And Patvisit.Dmc_Slno     = ? " & _
                              "And (Patvisit.Vsc_Cancel Is Null) " & _
                              "And Visitype.Vs_Code      = Patvisit.Vs_Code " & _
                              "And Patvisit.Do_Code      = Doctor.Do_Code " & _
                              "And Doctor.sp_Code      = Speciality.sp_Code " & _
                              "And Patvisit.Vsc_Taxcode  = Tax.Tx_Code(+) " & _
                              "And Disbillheadmast.Hd_Code(+) = Disbillheaddetl.Hd_Code " & _
                              "And Disbillheaddetl.Pc_Code(+) = Procategory.Pc_Code " & _
                              "And Ipparam.Mh_Code       = ? "
            OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
            OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")
            OcmdRecords.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))
            If sTax = "Y" Then
                strSQL = strSQL & "And Patvisit.Vsc_Taxcode Is Not Null "
            End If
            If pkCode = "" Then
                strSQL = strSQL & "And Nvl(Patvisit.Pk_Code,'N') = 'N' "
            Else
                strSQL = strSQL & "And Nvl(Patvisit.Pk_Code,'N') = ? "
                ' pkCode is bound after HoCode because its mark follows the Ipparam.Mh_Code mark
                ' in the text. For a package print, the visit branch therefore binds four values.
                OcmdRecords.Parameters.AddWithValue("?", pkCode)
            End If

            If topUp = "TC" Then
                strSQL = strSQL & "And Nvl(Rpc_Scheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                strSQL = strSQL & "And Nvl(Rpc_Scheme,'N') = 'N' "
            End If
            If bShowOnlyCreditPay And (topUp <> "TC") Then
                strSQL = strSQL & "And Nvl(Rpc_Scheme,'N') = 'Y' "
            End If

            ' The Group By must repeat exactly the non-aggregated expressions of this branch's
            ' select, including the head Decodes chosen by the same condition as above.
            strSQL = strSQL & "Group By "
            If sHideDisbillHead = "N" And sOrderby = "O" Then
                strSQL = strSQL & "  Decode(Nvl(Disbillheadmast.Hd_Order,0),0,Nvl(Procategory.Pcn_Order,0),Nvl(Disbillheadmast.Hd_Order,0)), " & _
                                  "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pc_Code,'HD' || Disbillheadmast.Hd_Code), " & _
                                  "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pcc_Desc,Disbillheadmast.Hd_Name), "
            Else
                strSQL = strSQL & "  Procategory.Pcn_Order, " & _
                                  "  Procategory.Pc_Code, " & _
                                  "  Procategory.Pcc_Desc, "
            End If
            ' Rpc_Scheme, the tax code and rate, and Pk_Code are keys too. A scheme visit and a
            ' non-scheme visit by one doctor, of one type, on one day therefore print as two
            ' lines. spc_desc is grouped because the speciality name is part of Pdc_Desc. Taxper
            ' is grouped with its Nvl, the same expression the select uses.
            strSQL = strSQL & "  Vsc_Desc,   Doc_Name,   Vsd_Date,   Rpc_Scheme,   Patvisit.Pk_Code,   Vsc_Taxonnet,   Vsc_Taxcode,   Nvl(Vsn_Taxper,0),   " & _
                     "Initcap(Txc_Desc),spc_desc " & _
                     "Union All " & _
                     "Select '1' BillMode, "
            ' With bShowBillingPackage, a bill raised under a package moves to its own head. That
            ' head has order 999, the package code as Pc_Code, the package description as
            ' Pcc_Desc, and Type "7". Bills without a package keep their category or bill head and
            ' Type "1".
            If bShowBillingPackage Then
                ' Within billing-package mode, bills without a package still choose between head
                ' and category by sHideDisbillHead and sOrderby, as visits do. Bills raised under
                ' a package override order, code and name.
                If sHideDisbillHead = "N" And sOrderby = "O" Then
                    strSQL = strSQL & "  Decode(Nvl(Billmast.Pk_Code,'N'),'N',Decode(Nvl(Disbillheadmast.Hd_Order,0),0,Nvl(Procategory.Pcn_Order,0),Nvl(Disbillheadmast.Hd_Order,0)),999) Pcn_Order, " & _
                                      "  Decode(Nvl(Billmast.Pk_Code,'N'),'N',Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pc_Code,'HD' || Disbillheadmast.Hd_Code),Billmast.Pk_Code) Pc_Code, " & _
                                      "  Decode(Nvl(Billmast.Pk_Code,'N'),'N',Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pcc_Desc,Disbillheadmast.Hd_Name),Packagemaster.Pkc_Desc) Pcc_Desc, "
                Else
                    ' Example: a bill raised under package P1 gets order 999, Pc_Code "P1" and the
                    ' package's description. All its lines form one head, sorted after the
                    ' ordinary categories when sorting by order. Packagemaster is outer-joined, so
                    ' a package code with no master row leaves Pcc_Desc null.
                    strSQL = strSQL & "  Decode(Nvl(Billmast.Pk_Code,'N'),'N',Procategory.Pcn_Order,999) Pcn_Order, " & _
                                      "  Decode(Nvl(Billmast.Pk_Code,'N'),'N',Procategory.Pc_Code,Billmast.Pk_Code) Pc_Code, " & _
                                      "  Decode(Nvl(Billmast.Pk_Code,'N'),'N',Procategory.Pcc_Desc,Packagemaster.Pkc_Desc) Pcc_Desc, "
                End If
                ' Type follows the same package test, so the head and the type of a bill line
                ' always agree.
                strSQL = strSQL & "  Decode(Nvl(Billmast.Pk_Code,'N'),'N','1','7') Type, "

            Else

                ' Without billing-package mode, bills take the same head rule as visits (heads
                ' only when sHideDisbillHead is "N" and sOrderby is "O"), not the
                ' sHideDisbillHead-only rule that services use.
                If sHideDisbillHead = "N" And sOrderby = "O" Then
                    strSQL = strSQL & "  Decode(Nvl(Disbillheadmast.Hd_Order,0),0,Nvl(Procategory.Pcn_Order,0),Nvl(Disbillheadmast.Hd_Order,0)) Pcn_Order, " & _
                                     "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pc_Code,'HD' || Disbillheadmast.Hd_Code) Pc_Code, " & _
                                     "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pcc_Desc,Disbillheadmast.Hd_Name) Pcc_Desc, "
                Else
                    strSQL = strSQL & "  Procategory.Pcn_Order Pcn_Order, " & _
                                     "  Procategory.Pc_Code Pc_Code, " & _
                                     "  Procategory.Pcc_Desc Pcc_Desc, "
                End If
                ' Outside billing-package mode, every bill line is Type "1", so it sorts with
                ' services and visits under Type ordering.
                strSQL = strSQL & "  '1' Type, "
            End If
            ' Worked example for a bill line: net 1000 with scheme "Y", co-payment 150 and
            ' deduction 50. This gives Ptpay 200, Copay 200, Noninsurd 0 and SchemeYptpay 1000 -
            ' (150 + 50) = 800. With no scheme, Ptpay and Noninsurd are both 1000.
            strSQL = strSQL & "  Initcap(Prodescription.Pdc_Desc) Pdc_Desc,   Initcap(Schemedetl.Scheme_Desc) Scheme_Desc,   Initcap(Prodescription.Pdc_Desc) Pdc_Descorg,   Schemedetl.Short_Code,   Schemedetl.Scheme_Cptcode,   Null Billperiod,   To_Char(Billdetl.Bmd_Date,'dd/MM/yyyy') Billdate,   Nvl(Billdetl.Pdn_Qty,0) Qty,   0 Loose,   0 Actloose,   " & _
                     "Prodescription.Cpt_Code,   Nvl(Billdetl.Pdn_Rate,0) Rate,   " & _
                     "Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0) Gross,   " & _
                     "Nvl(Billdetl.Bmn_Disamt,0) Discount,   " & _
                     "Nvl(Billdetl.Bmn_Netamt,0) Netamount,   " & _
                     "DECODE(nvl(rpc_scheme,'Y'),'Y', " & _
                     "(nvl(billdetl.bmn_netamt,0) - (nvl(billdetl.rpn_copayment,0) + nvl(billdetl.bmn_deduct,0)) ),0 ) SchemeYptpay,   " & _
                     "Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Billdetl.Bmn_Netamt,0)),Nvl(Billdetl.Rpn_Copayment,0)+Nvl(Billdetl.Bmn_Deduct,0)) Ptpay,   Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Billdetl.Bmn_Netamt,0)),0) Noninsurd,   " & _
                     "Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Billdetl.Rpn_Copayment,0)+Nvl(Billdetl.Bmn_Deduct,0),0) Copay,   " & _
                     "Nvl(Rpc_Scheme,'N') Rpc_Scheme,Bmc_Taxonnet Taxonnet,Nvl(Bdn_Taxper,0) Taxper,Billdetl.Bdc_Taxcode Tx_Code,Initcap(Txc_Desc) Txc_Desc,Nvl(Bdn_Tottaxch,0) + Nvl(Bdn_Tottaxcr,0) Tottax,   Nvl(Bdn_Taxsplit1,0) Sgst,Nvl(Bdn_Taxsplit2,0) Cgst,"
            If topUp = "TC" Then
                strSQL = strSQL & "Nvl(Bdn_Tottaxch,0) Tottaxch,Nvl(Bdn_Tottaxcr,0) Tottaxcr "
            ElseIf topUp = "OC" Then
                strSQL = strSQL & "Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Bdn_Tottaxch,0)) Tottaxch,Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Bdn_Tottaxch,0) + Nvl(Bdn_Tottaxcr,0)),Nvl(Bdn_Tottaxcr,0)) Tottaxcr "
            Else
                strSQL = strSQL & "Nvl(Bdn_Tottaxch,0) Tottaxch,Nvl(Bdn_Tottaxcr,0) Tottaxcr "
            End If
            ' Mastpkcode carries the bill's own package code, so callers can tell lines of a
            ' package-raised bill from loose package items.
            strSQL = strSQL & ",Billdetl.Pk_Code,Billmast.Pk_Code Mastpkcode, null ITC_BATCHNO, null ITD_EXPDATE "
            ' Packagemaster is outer-joined only to fetch the package description for
            ' billing-package heads, so bills without a package keep their lines. Cancelled bills
            ' are removed at bill level through Bmc_Cancel, and there is no per-line cancel test
            ' here.
            strSQL = strSQL & " From Billdetl,   Billmast,   Prodescription,   Progroup,   Procategory,   Schemedetl,   Disbillheadmast,   Disbillheaddetl,   Tax,   Packagemaster " & _
                    "Where Billdetl.Bmc_Slno          = Billmast.Bmc_Slno " & _
                    "And Billmast.Pk_Code             = Packagemaster.Pk_Code(+) " & _
                    "And Billdetl.Pd_Code             = Prodescription.Pd_Code " & _
                    "And Prodescription.Pg_Code       = Progroup.Pg_Code " & _
                    "And Progroup.Pc_Code             = Procategory.Pc_Code " & _
                    "And Billmast.Ip_No               = ? " & _
                    "And Billmast.Dmc_Slno            = ? " & _
                    "And Schemedetl.Pd_Code(+)        = Prodescription.Pd_Code " & _
                    "And Billdetl.Bdc_Taxcode         = Tax.Tx_Code(+) " & _
                    "And Disbillheadmast.Hd_Code(+) = Disbillheaddetl.Hd_Code " & _
                    "And Disbillheaddetl.Pc_Code(+) = Procategory.Pc_Code " & _
                    "And Schemedetl.Sc_Code(+)        = ? And Nvl(Billmast.Bmc_Cancel,'N') = 'N'"
            OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
            OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")
            ' The scheme code is bound third because the Sc_Code mark is the last one in this
            ' Where text, after Ip_No and Dmc_Slno.
            OcmdRecords.Parameters.AddWithValue("?", sSchemeCode & "")
            If sTax = "Y" Then
                strSQL = strSQL & "And Billdetl.Bdc_Taxcode Is Not Null "
            End If
            If pkCode = "" Then
                ' Without a package filter, a bill line is kept if it has no package, or if both
                ' the line and its bill carry one. Lines that name a package on a bill raised
                ' without one are left out.
                strSQL = strSQL & "And (Nvl(Billdetl.Pk_Code,'N') = 'N' Or (Billdetl.Pk_Code Is Not Null And Billmast.Pk_Code Is Not Null))"
            Else
                ' A package print takes only bill lines tagged with that package, whatever the
                ' bill itself carries. The both-tagged rule applies only to the full bill.
                strSQL = strSQL & "And Nvl(Billdetl.Pk_Code,'N') = ? "
                OcmdRecords.Parameters.AddWithValue("?", pkCode)
            End If

            ' Coverage is read from the bill line (Billdetl.Rpc_Scheme), so one bill can
            ' contribute both scheme and non-scheme lines.
            If topUp = "TC" Then
                strSQL = strSQL & "And Nvl(Billdetl.Rpc_Scheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                strSQL = strSQL & "And Nvl(Billdetl.Rpc_Scheme,'N') = 'N' "
            End If
            If bShowOnlyCreditPay And (topUp <> "TC") Then
                strSQL = strSQL & "And Nvl(Billdetl.Rpc_Scheme,'N') = 'Y' "
            End If

            ' Room rent is wrapped in its own grouped subquery. Rent rows that produce identical
            ' printed lines, with the same bed, period, date, quantity and tax, are merged and
            ' their amounts summed. Qty stays in the Group By, so rows with different day counts
            ' are not merged.
            strSQL = strSQL & "Union All " & _
                     "Select Billmode,Pcn_Order,Pc_Code,Pcc_Desc,Type,Pdc_Desc,Scheme_Desc,Pdc_Descorg,Short_Code,Scheme_Cptcode, " & _
                     "Billperiod,Billdate,Qty,Loose,Actloose,Cpt_Code,Sum(Rate) Rate,Sum(Gross) Gross,Sum(Discount) Discount,Sum(Net) Net,SUM(SchemeYptpay) SchemeYptpay,Sum(Ptpay) Ptpay, Sum(Noninsurd) Noninsurd,Sum(Copay) Copay," & _
                     "Rpc_Scheme,Taxonnet,Taxper,Tx_Code,Txc_Desc,Sum(Tottax) Tottax, Sum(Sgst) Sgst,Sum(Cgst) Cgst,Sum(Tottaxch) Tottaxch,Sum(Tottaxcr) Tottaxcr,Pk_Code,Null Mastpkcode, null ITC_BATCHNO, null ITD_EXPDATE From ( "

            ' When the hospital taxes rent by slab, taxable rent goes under a separate code, the
            ' category code prefixed "T", with " TAXABLE" added to the name. Taxed and untaxed
            ' rent then subtotal apart. Otherwise all rent shares the category or bill head.
            If tax = "Y" Then
                ' Example with slab tax on and heads hidden: rent of category "R5", named ROOM
                ' RENT, prints under "TR5" as "ROOM RENT TAXABLE" when the rent row has a tax
                ' code. It prints under "R5" as "ROOM RENT" when it has none.
                If sHideDisbillHead = "Y" Then
                    strSQL = strSQL & " Select '1' BillMode,Nvl(Procategory.Pcn_Order,0) Pcn_Order, "
                    strSQL = strSQL & "Decode(Nvl(Disrmrentdetl.Rdc_Taxcode,'N'),'N',Procategory.Pc_Code,'T' || Procategory.Pc_Code) Pc_Code, "
                    strSQL = strSQL & "  Decode(Nvl(Disrmrentdetl.Rdc_Taxcode,'N'),'N',Procategory.Pcc_Desc,Procategory.Pcc_Desc || ' TAXABLE') "
                    ' With bBystander, bystander occupancy is marked on the head name. Bystander
                    ' rent then forms its own head, because Pcc_Desc is part of the grouping.
                    If bBystander Then strSQL = strSQL & "|| Decode(Disrmrentdetl.Rmc_Occupby,'B',' [Bystander]','') "
                    strSQL = strSQL & "Pcc_Desc, "
                Else
                    ' With heads shown, a mapped category keeps its "HD" code whether or not the
                    ' rent is taxed, and only its name gains " TAXABLE". An unmapped category gets
                    ' the "T" prefix as above. Taxed and untaxed rent of a mapped head therefore
                    ' share Pc_Code but differ in Pcc_Desc.
                    strSQL = strSQL & "Select '1' BillMode,Decode(Nvl(Disbillheadmast.Hd_Order,0),0,Nvl(Procategory.Pcn_Order,0),Nvl(Disbillheadmast.Hd_Order,0))Pcn_Order, "
                    strSQL = strSQL & "  Decode(Nvl(Disrmrentdetl.Rdc_Taxcode,'N'),'N',Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pc_Code,'HD' || Disbillheadmast.Hd_Code),"
                    strSQL = strSQL & "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'','T' || Procategory.Pc_Code,'HD' || Disbillheadmast.Hd_Code)) Pc_Code, "
                    strSQL = strSQL & "  Decode(Nvl(Disrmrentdetl.Rdc_Taxcode,'N'),'N',Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pcc_Desc,Disbillheadmast.Hd_Name),"
                    strSQL = strSQL & "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pcc_Desc,Disbillheadmast.Hd_Name) || ' TAXABLE')  "
                    If bBystander Then strSQL = strSQL & "|| Decode(Disrmrentdetl.Rmc_Occupby,'B',' [Bystander]','') "
                    strSQL = strSQL & "Pcc_Desc, "
                End If
            Else
                If sHideDisbillHead = "Y" Then
                    strSQL = strSQL & " Select '1' BillMode,Nvl(Procategory.Pcn_Order,0) Pcn_Order, "
                    strSQL = strSQL & "  Procategory.Pc_Code Pc_Code, "
                    strSQL = strSQL & "  Procategory.Pcc_Desc "
                    If bBystander Then strSQL = strSQL & "|| Decode(Disrmrentdetl.Rmc_Occupby,'B',' [Bystander]','') "

                    strSQL = strSQL & "Pcc_Desc, "
                Else
                    ' Without slab tax, rent follows the service rule: the head replaces the
                    ' category unless sHideDisbillHead is "Y". Unlike visits and bills, sOrderby
                    ' has no effect on rent heads.
                    strSQL = strSQL & "Select '1' BillMode,Decode(Nvl(Disbillheadmast.Hd_Order,0),0,Nvl(Procategory.Pcn_Order,0),Nvl(Disbillheadmast.Hd_Order,0))Pcn_Order, "
                    strSQL = strSQL & "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pc_Code,'HD' || Disbillheadmast.Hd_Code) Pc_Code, "
                    strSQL = strSQL & "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pcc_Desc,Disbillheadmast.Hd_Name) "
                    If bBystander Then strSQL = strSQL & "|| Decode(Disrmrentdetl.Rmc_Occupby,'B',' [Bystander]','') "
                    strSQL = strSQL & "Pcc_Desc, "
                End If
            End If
            ' Example: room type "DELUXE" and bed "B12" give "Deluxe-B12". With
            ' bShowBystanderInBed, a bystander row gives "Deluxe-B12 - Bystander" after Initcap.
            ' bBystander and bShowBystanderInBed are tested separately, so both marks can appear
            ' on one line.
            strSQL = strSQL & "  '1' Type, Initcap(Roomtype.Rtc_Desc   || '-'   || Bed.Bdc_No "
            ' With bShowBystanderInBed, the bystander mark goes on the bed line instead. Pdc_Desc
            ' and Pdc_Descorg must get the same suffix so the two columns stay alike.
            If bShowBystanderInBed Then strSQL = strSQL & "|| Decode(Disrmrentdetl.Rmc_Occupby,'B',' - Bystander','') "
            strSQL = strSQL & " ) Pdc_Desc, " & _
                     "  Null Scheme_Desc, " & _
                     "  Initcap(Roomtype.Rtc_Desc   || '-'   || Bed.Bdc_No "
            If bShowBystanderInBed Then strSQL = strSQL & "|| Decode(Disrmrentdetl.Rmc_Occupby,'B',' - Bystander','') "
            ' Billperiod shows occupation and release times, and Billdate is the release date, so
            ' a stay is dated by the day it ended. Qty is the day count, and net is days times
            ' daily amount minus discount. For example, 3 days at 800 with discount 100 give gross
            ' 2400 and net 2300. With a scheme, SchemeYptpay is that 2300 minus the co-pay amount.
            strSQL = strSQL & " ) Pdc_Descorg, " & _
                     "  Null Short_Code, " & _
                     "  Null Scheme_Cptcode, " & _
                     "  '-' || To_Char(Rmall.Rmd_Occupdate,'dd/MM/yyyy hh:mi:ss AM') || ' To ' || To_Char(Rmall.Rmd_Relesedate,'dd/MM/yyyy hh:mi:ss AM') Billperiod, " & _
                     "  To_Char(Rmall.Rmd_Relesedate,'dd/MM/yyyy') Billdate, " & _
                     "  Nvl(Rdn_Days,0) Qty, " & _
                     "  0 Loose, " & _
                     "  0 Actloose, " & _
                     "  '' Cpt_Code, " & _
                     "  Nvl(Rdn_Amount,0) Rate, " & _
                     "  Nvl(Rdn_Days,0) * Nvl(Rdn_Amount,0) Gross, " & _
                     "  Nvl(Rdn_Disamt,0) Discount, " & _
                     "  (Nvl(Rdn_Days,0)                                * Nvl(Rdn_Amount,0)) - Nvl(Rdn_Disamt,0) Net, " & _
                     "  DECODE(nvl(rpc_scheme,'Y'),'Y', " & _
                     "(nvl(rdn_days,0) * nvl(rdn_amount,0) - (nvl(rdn_disamt,0)+nvl(rdn_copayamt,0))),0) SchemeYptpay, " & _
                     "  Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Rdn_Days,0) * Nvl(Rdn_Amount,0)) - Nvl(Rdn_Disamt,0),Nvl(Rdn_Copayamt,0)) Ptpay, " & _
                     "  Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Rdn_Days,0) * Nvl(Rdn_Amount,0)) - Nvl(Rdn_Disamt,0),0) Noninsurd, " & _
                     "  Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Rdn_Copayamt,0),0) Copay, " & _
                     "  Nvl(Rpc_Scheme,'N') Rpc_Scheme,Rdc_Taxonnet Taxonnet,Nvl(Rdn_Taxper,0) Taxper,Disrmrentdetl.Rdc_Taxcode Tx_Code,Initcap(Txc_Desc) Txc_Desc,Nvl(Rdn_Tottaxch,0) + Nvl(Rdn_Tottaxcr,0) Tottax ,  Nvl(Rdn_Taxsplit1,0) Sgst,Nvl(Rdn_Taxsplit2,0) Cgst,"
            If topUp = "TC" Then
                strSQL = strSQL & "Nvl(Rdn_Tottaxch,0) Tottaxch,Nvl(Rdn_Tottaxcr,0) Tottaxcr "
            ElseIf topUp = "OC" Then
                strSQL = strSQL & "Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Rdn_Tottaxch,0)) Tottaxch,Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Rdn_Tottaxch,0) + Nvl(Rdn_Tottaxcr,0)),Nvl(Rdn_Tottaxcr,0)) Tottaxcr "
            Else
                strSQL = strSQL & "Nvl(Rdn_Tottaxch,0) Tottaxch,Nvl(Rdn_Tottaxcr,0) Tottaxcr "
            End If
            ' The inner rent select ends with Pk_Code from the room allocation. The grouping
            ' wrapper above adds the null Mastpkcode and batch columns, so the wrapper, not this
            ' select, must match the union's column list.
            strSQL = strSQL & ",Rmall.Pk_Code "
            ' Rmall is matched on occupant type as well as slot and admission. This keeps patient
            ' and bystander allocations of the same slot apart.
            strSQL = strSQL & "From Disrmrentdetl,   Procategory,   Bed,   Roomtype,   Rmall,   Disbillheadmast,   Disbillheaddetl,   Tax " & _
                    "Where Disrmrentdetl.Bd_Code               = Bed.Bd_Code " & _
                    "And Rmall.Rm_Slno                         = Disrmrentdetl.Rm_Slno " & _
                    "And Rmall.Ip_No                           = Disrmrentdetl.Ip_No " & _
                    "And Rmall.Rmc_Occupby                     = Disrmrentdetl.Rmc_Occupby " & _
                    "And Bed.Rt_Code                           = Roomtype.Rt_Code " & _
                    "And Disrmrentdetl.Pc_Code                 = Procategory.Pc_Code " & _
                    "And Disrmrentdetl.Ip_No                   = ? " & _
                    "And Disrmrentdetl.Dmc_Slno                = ? " & _
                    "And Disbillheadmast.Hd_Code(+)            = Disbillheaddetl.Hd_Code " & _
                    "And Disbillheaddetl.Pc_Code(+)            = Procategory.Pc_Code " & _
                    "And Disrmrentdetl.Rdc_Taxcode             = Tax.Tx_Code(+) " & _
                    "And (Nvl(Rdn_Days,0) * Nvl(Rdn_Amount,0)) > 0 "
            ' Only ipNo and dmcSlno are bound for rent. Rows whose days times amount is not
            ' positive are removed here, before grouping, so only rows with a positive gross reach
            ' the merge.
            OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
            OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")
            If sTax = "Y" Then
                strSQL = strSQL & "And Disrmrentdetl.Rdc_Taxcode Is Not Null "
            End If
            ' Rent package membership is read from the room allocation (Rmall), not from the rent
            ' detail row.
            If pkCode = "" Then
                strSQL = strSQL & "And Nvl(Rmall.Pk_Code,'N') = 'N' "
            Else
                strSQL = strSQL & "And Nvl(Rmall.Pk_Code,'N') = ? "
                OcmdRecords.Parameters.AddWithValue("?", pkCode)
            End If

            If topUp = "TC" Then
                strSQL = strSQL & "And Nvl(Rpc_Scheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                strSQL = strSQL & "And Nvl(Rpc_Scheme,'N') = 'N' "
            End If
            If bShowOnlyCreditPay And (topUp <> "TC") Then
                strSQL = strSQL & "And Nvl(Rpc_Scheme,'N') = 'Y' "
            End If
            ' Rate, gross and all shares are summed across merged rent rows, while Taxper stays a
            ' grouping key. Rows with different tax rates never merge.
            strSQL = strSQL & " ) Group By Billmode,Pcn_Order,Pc_Code,Pcc_Desc,Type,Pdc_Desc,Scheme_Desc,Pdc_Descorg,Short_Code,Scheme_Cptcode,Billperiod,Billdate, Qty, Loose,Actloose, Cpt_Code, Rpc_Scheme,Taxonnet, Taxper,Tx_Code,Txc_Desc, Pk_Code "
            ' sSplit "N" lists pharmacy under the single pharmacy category from
            ' Ipparam.Ipc_Phcode, with the pharmacy name added to the head. Any other value gives
            ' one head per outlet instead.
            If sSplit = "N" Then
                ' Example: head "PHARMACY" and pharmacy name "MAIN" give "PHARMACY-MAIN". The
                ' pharmacy name comes from the outlet on the bill, so sales from different outlets
                ' get different head names while sharing the one pharmacy category code.
                strSQL = strSQL & "Union All "
                If sHideDisbillHead = "N" And sOrderby = "O" Then
                    strSQL = strSQL & "Select '1' BillMode, " & _
                                      "  Decode(Nvl(Disbillheadmast.Hd_Order,0),0,Nvl(Procategory.Pcn_Order,0),Nvl(Disbillheadmast.Hd_Order,0))Pcn_Order, " & _
                                      "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pc_Code,'HD' || Disbillheadmast.Hd_Code) Pc_Code, " & _
                                      "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pcc_Desc,Disbillheadmast.Hd_Name)|| '-' " & _
                                      "  || Pharmacy.Phc_Name Pcc_Desc , "
                Else
                    strSQL = strSQL & " Select '1' BillMode, " & _
                                      "  Procategory.Pcn_Order Pcn_Order, " & _
                                      "  Procategory.Pc_Code, " & _
                                      "  Procategory.Pcc_Desc || '-' " & _
                                      "  || Pharmacy.Phc_Name Pcc_Desc, "
                End If
                ' Type "2" marks pharmacy sales in both sSplit forms.
                strSQL = strSQL & "  '2' Type, "
                ' With showBatch, the batch number and expiry date are added to the item name, as
                ' in "Paracetamol[B.No:-B7][ExpDate:-...]". Pdc_Descorg gets the same text below.
                ' It is the last sort key, so batches of one item list apart.
                If showBatch = True Then
                    strSQL = strSQL & "  Initcap(Meddesc.Itc_Desc)||'[B.No:-'||Trim(Pbilldetl.Itc_Batchno)||']'||'[ExpDate:-'||To_Char(Pbilldetl.Itd_Expdate,'dd/MM/yyyy')||']' Pdc_Desc, "
                Else
                    strSQL = strSQL & "  Initcap(Meddesc.Itc_Desc) Pdc_Desc, "
                End If
                strSQL = strSQL & "  Null Scheme_Desc, "
                If showBatch = True Then
                    strSQL = strSQL & "  Initcap(Meddesc.Itc_Desc)||'[B.No:-'||Trim(Pbilldetl.Itc_Batchno)||']'||'[ExpDate:-'||To_Char(Pbilldetl.Itd_Expdate,'dd/MM/yyyy')||']' Pdc_Descorg, "
                Else
                    strSQL = strSQL & "  Initcap(Meddesc.Itc_Desc) Pdc_Descorg, "
                End If
                ' Loose turns the loose count into packs, and Actloose keeps the raw count. A
                ' breakable item with 5 loose units and a break quantity of 10 gives Loose 0.5 and
                ' Actloose 5. A zero or null break quantity counts as 1, so the division never
                ' divides by zero. Gross is rebuilt as Bdn_Amount plus discount because Bdn_Amount
                ' is used as the net.
                strSQL = strSQL & "  Null Short_Code, " & _
                                "  Null Scheme_Cptcode, " & _
                                "  Null Billperiod, " & _
                                "  To_Char(Pbilldetl.Bmd_Date,'dd/MM/yyyy') Billdate, " & _
                                "  Nvl(Bdn_Qty,0) Qty, " & _
                                "  Decode(Nvl(Pbc_Itc_Breakable,'N'),'N',0,Nvl(Bdn_Loose,0)/Decode(Nvl(Pbn_Itn_Breakqty,1),0,1,Nvl(Pbn_Itn_Breakqty,1))) Loose, " & _
                                "  Nvl(Bdn_Loose,0) Actloose, " & _
                                "  '' Cpt_Code, " & _
                                "  Decode(Pbilldetl.Itc_Mrptype,'N',Pbilldetl.Itn_Mrp,'B',Pbilldetl.Itn_Mrp/Pbilldetl.Itn_Pack /Pbilldetl.Itn_Strip,Pbilldetl.Itn_Mrp / Pbilldetl.Itn_Strip) Rate, " & _
                                "  Nvl(Pbilldetl.Bdn_Amount,0)                                             + Nvl(Pbilldetl.Bmn_Disamt,0) Gross, " & _
                                "  Nvl(Pbilldetl.Bmn_Disamt,0) Discount, " & _
                                "  Nvl(Pbilldetl.Bdn_Amount,0) Netamount, " & _
                                "  DECODE(nvl(rpc_scheme,'Y'),'Y', (nvl(pbilldetl.bdn_amount,0)- nvl(pbilldetl.rpn_copayment,0)),0) SchemeYptpay, " & _
                                "  Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),Nvl(Pbilldetl.Rpn_Copayment,0)) Ptpay, " & _
                                "  Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),0) Noninsurd, " & _
                                "  Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Pbilldetl.Rpn_Copayment,0),0) Copay, " & _
                                "  Nvl(Rpc_Scheme,'N') Rpc_Scheme,Bdc_Taxonnet Taxonnet,Nvl(Pbilldetl.Txn_Salper,0) Taxper,Pbilldetl.Tx_Code Tx_Code,Initcap(Txc_Desc) Txc_Desc,Nvl(Bdn_Tottaxch,0) + Nvl(Bdn_Tottaxcr,0) Tottax,   Nvl(Bdn_Sgstamt,0) Sgst,Nvl(Bdn_Cgstamt,0) Cgst,"
                ' Pharmacy lines take Sgst and Cgst from Bdn_Sgstamt and Bdn_Cgstamt. The charged
                ' and credited parts come from Bdn_Tottaxch and Bdn_Tottaxcr under the same
                ' three-way rule as the other sources.
                If topUp = "TC" Then
                    strSQL = strSQL & "Nvl(Bdn_Tottaxch,0) Tottaxch,Nvl(Bdn_Tottaxcr,0) Tottaxcr "
                ElseIf topUp = "OC" Then
                    strSQL = strSQL & "Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Bdn_Tottaxch,0)) Tottaxch,Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Bdn_Tottaxch,0) + Nvl(Bdn_Tottaxcr,0)),Nvl(Bdn_Tottaxcr,0)) Tottaxcr "
                Else
                    strSQL = strSQL & "Nvl(Bdn_Tottaxch,0) Tottaxch,Nvl(Bdn_Tottaxcr,0) Tottaxcr "
                End If
                ' Only the pharmacy and return branches carry real batch number and expiry values.
                ' Every other branch fills these two positions with nulls.
                strSQL = strSQL & ",Pbilldetl.Pk_Code,Null Mastpkcode,pbilldetl.ITC_BATCHNO,pbilldetl.ITD_EXPDATE "
                ' The pharmacy category is Ipc_Phcode of the hospital on the pharmacy bill
                ' (Pbillmast.Mh_Code), not of the session, and the bill head tables join to that
                ' category. Pharmacy is outer-joined, so a bill whose outlet has no Pharmacy row
                ' still appears.
                strSQL = strSQL & "  From Pbillmast,   Pbilldetl,   Pharmacy,   Procategory,   Ipparam,   Disbillheadmast,   Disbillheaddetl,   Meddesc,   Tax " & _
                                "Where Pbillmast.Bmc_Slno          = Pbilldetl.Bmc_Slno " & _
                                "And Pbillmast.Ou_Code             = Pharmacy.Ou_Code(+) " & _
                                "And Pbilldetl.It_Code             = Meddesc.It_Code " & _
                                "And Pbilldetl.Tx_Code             = Tax.Tx_Code(+) " & _
                                "And Procategory.Pc_Code           = Ipparam.Ipc_Phcode " & _
                                "And Pbillmast.Mh_Code             = Ipparam.Mh_Code " & _
                                "And Disbillheadmast.Hd_Code(+)    = Disbillheaddetl.Hd_Code " & _
                                "And Disbillheaddetl.Pc_Code(+)    = Procategory.Pc_Code " & _
                                "And Pbillmast.Ip_No               = ? " & _
                                "And Pbillmast.Dmc_Slno            = ? " & _
                                "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' "
                ' Only ipNo and dmcSlno are bound here. The category comes through joins, not
                ' through a placeholder.
                OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
                OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")

                If sTax = "Y" Then
                    strSQL = strSQL & "And Pbilldetl.Tx_Code Is Not Null "
                End If
                If pkCode = "" Then
                    strSQL = strSQL & "And Nvl(Pbilldetl.Pk_Code,'N') = 'N' "
                Else
                    strSQL = strSQL & "And Nvl(Pbilldetl.Pk_Code,'N') = ? "
                    OcmdRecords.Parameters.AddWithValue("?", pkCode)
                End If
            Else
                ' The Pcn_Order subquery comes first in this branch's text, so its HoCode is bound
                ' before sCategory.
                strSQL = strSQL & "Union All " & _
                                  "Select '1' BillMode, " & _
                                  "  (Select Procategory.Pcn_Order " & _
                                  "  From Procategory " & _
                                  "  Where Pc_Code In " & _
                                  "    (Select Ipc_Phcode From Ipparam Where Mh_Code = ? " & _
                                  "    ) " & _
                                  "  )Pcn_Order, "
                OcmdRecords.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))
                If bMedicineHead Then
                    ' sCode is only ever "1" or "2" from the code above, so it is written into the
                    ' text as a literal. sCategory goes in as a parameter. With an outlet code of,
                    ' for example, "05", Pc_Code becomes "105" or "205".
                    strSQL = strSQL & "'" & sCode & "' || Outlet.Ou_Code Pc_Code, " & _
                                      "  ? " & _
                                      "  || '-' " & _
                                      "  || Outlet.Ouc_Desc Pcc_Desc, " & _
                                      "  '2' Type, "
                    OcmdRecords.Parameters.AddWithValue("?", sCategory)
                Else
                    ' Items flagged as medicine always go under "1" plus the outlet with the name
                    ' MEDICINE. Everything else goes under sCode plus the outlet with sCategory.
                    strSQL = strSQL & "  Decode(Nvl(Itc_Medicine,'N'),'Y','1','" & sCode & "')||Outlet.Ou_Code Pc_Code, " & _
                                      "  Decode(Nvl(Itc_Medicine,'N'),'Y','MEDICINE',?) " & _
                                      "  || '-' " & _
                                      "  || Outlet.Ouc_Desc Pcc_Desc, " & _
                                  "  '2' Type, "
                    ' Binding order for this branch follows the text: HoCode for the order
                    ' subquery, then sCategory for the Decode, then ipNo and dmcSlno for the Where
                    ' clause further down.
                    OcmdRecords.Parameters.AddWithValue("?", sCategory)
                End If
                If showBatch = True Then
                    strSQL = strSQL & "  Initcap(Meddesc.Itc_Desc)||'[B.No:-'||Trim(Pbilldetl.Itc_Batchno)||']'||'[ExpDate:-'||To_Char(Pbilldetl.Itd_Expdate,'dd/MM/yyyy')||']' Pdc_Desc, "
                Else
                    strSQL = strSQL & "  Initcap(Meddesc.Itc_Desc) Pdc_Desc, "
                End If
                strSQL = strSQL & "  Null Scheme_Desc, "
                If showBatch = True Then
                    strSQL = strSQL & "  Initcap(Meddesc.Itc_Desc)||'[B.No:-'||Trim(Pbilldetl.Itc_Batchno)||']'||'[ExpDate:-'||To_Char(Pbilldetl.Itd_Expdate,'dd/MM/yyyy')||']' Pdc_Descorg, "
                Else
                    strSQL = strSQL & "  Initcap(Meddesc.Itc_Desc) Pdc_Descorg, "
                End If
                ' Rate is the MRP per selling unit, chosen by Itc_Mrptype. "N" takes the MRP as it
                ' is, "B" divides it by pack and strip, and any other type divides it by strip.
                ' For example, MRP 120 with pack 10 and strip 12 gives 1 for "B" and 10 otherwise.
                ' SchemeYptpay subtracts only the co-payment, because the amount is already net of
                ' discount.
                strSQL = strSQL & "  Null Short_Code, " & _
                                  "  Null Scheme_Cptcode, " & _
                                  "  Null Billperiod, " & _
                                  "  To_Char(Pbilldetl.Bmd_Date,'dd/MM/yyyy') Billdate, " & _
                                  "  Nvl(Bdn_Qty,0) Qty, " & _
                                  "  Decode(Nvl(Pbc_Itc_Breakable,'N'),'N',0,Nvl(Bdn_Loose,0)/Decode(Nvl(Pbn_Itn_Breakqty,1),0,1,Nvl(Pbn_Itn_Breakqty,1))) Loose, " & _
                                  "  Nvl(Bdn_Loose,0) Actloose, " & _
                                  "  '' Cpt_Code, " & _
                                  "  Decode(Pbilldetl.Itc_Mrptype,'N',Pbilldetl.Itn_Mrp,'B',Pbilldetl.Itn_Mrp/Pbilldetl.Itn_Pack /Pbilldetl.Itn_Strip,Pbilldetl.Itn_Mrp / Pbilldetl.Itn_Strip) Rate, " & _
                                  "  Nvl(Pbilldetl.Bdn_Amount,0)                                             + Nvl(Pbilldetl.Bmn_Disamt,0) Gross, " & _
                                  "  Nvl(Pbilldetl.Bmn_Disamt,0) Discount, " & _
                                  "  Nvl(Pbilldetl.Bdn_Amount,0) Netamount, " & _
                                  "  DECODE(nvl(rpc_scheme,'Y'),'Y', (nvl(pbilldetl.bdn_amount,0)- nvl(pbilldetl.rpn_copayment,0)),0) SchemeYptpay, " & _
                                  "  Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),Nvl(Pbilldetl.Rpn_Copayment,0)) Ptpay, " & _
                                  "  Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),0) Noninsurd, " & _
                                  "  Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Pbilldetl.Rpn_Copayment,0),0) Copay, " & _
                                  "  Nvl(Rpc_Scheme,'N') Rpc_Scheme,Bdc_Taxonnet Taxonnet,Nvl(Pbilldetl.Txn_Salper,0) Taxper,Pbilldetl.Tx_Code Tx_Code,Initcap(Txc_Desc) Txc_Desc,Nvl(Bdn_Tottaxch,0) + Nvl(Bdn_Tottaxcr,0) Tottax,   Nvl(Bdn_Sgstamt,0) Sgst,Nvl(Bdn_Cgstamt,0) Cgst,"
                If topUp = "TC" Then
                    strSQL = strSQL & "Nvl(Bdn_Tottaxch,0) Tottaxch,Nvl(Bdn_Tottaxcr,0) Tottaxcr "
                ElseIf topUp = "OC" Then
                    strSQL = strSQL & "Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Bdn_Tottaxch,0)) Tottaxch,Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Bdn_Tottaxch,0) + Nvl(Bdn_Tottaxcr,0)),Nvl(Bdn_Tottaxcr,0)) Tottaxcr "
                Else
                    strSQL = strSQL & "Nvl(Bdn_Tottaxch,0) Tottaxch,Nvl(Bdn_Tottaxcr,0) Tottaxcr "
                End If
                strSQL = strSQL & ",Pbilldetl.Pk_Code,Null Mastpkcode,pbilldetl.ITC_BATCHNO,pbilldetl.ITD_EXPDATE  "
                ' This branch joins Outlet instead of Pharmacy and needs no category join, since
                ' code and name are built from the outlet. Outlet is outer-joined, so a bill whose
                ' outlet is unknown still appears. Pcn_Order comes from the pharmacy category of
                ' the session's hospital.
                strSQL = strSQL & "  From Pbillmast,   Pbilldetl,   Outlet,   Meddesc,   Tax " & _
                                "Where Pbillmast.Bmc_Slno          = Pbilldetl.Bmc_Slno " & _
                                "And Pbillmast.Ou_Code             = Outlet.Ou_Code(+) " & _
                                "And Pbilldetl.It_Code             = Meddesc.It_Code " & _
                                "And Pbilldetl.Tx_Code             = Tax.Tx_Code(+) " & _
                                "And Pbillmast.Ip_No               = ? " & _
                                "And Pbillmast.Dmc_Slno            = ? " & _
                                "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' "
                OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
                OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")

                If sTax = "Y" Then
                    strSQL = strSQL & "And Pbilldetl.Tx_Code Is Not Null "
                End If
                If pkCode = "" Then
                    strSQL = strSQL & "And Nvl(Pbilldetl.Pk_Code,'N') = 'N' "
                Else
                    strSQL = strSQL & "And Nvl(Pbilldetl.Pk_Code,'N') = ? "
                    OcmdRecords.Parameters.AddWithValue("?", pkCode)
                End If
            End If
            ' These scheme filters sit outside the sSplit branches on purpose, since both pharmacy
            ' branches alias the detail table as Pbilldetl.
            If topUp = "TC" Then
                strSQL = strSQL & "And Nvl(Pbilldetl.Rpc_Scheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                strSQL = strSQL & "And Nvl(Pbilldetl.Rpc_Scheme,'N') = 'N' "
            End If
            If bShowOnlyCreditPay And (topUp <> "TC") Then
                strSQL = strSQL & "And Nvl(Pbilldetl.Rpc_Scheme,'N') = 'Y' "
            End If

            ' This Union All links the pharmacy branch to the next one: the surgery wrapper when
            ' bSingleSurgeryHead is set, and otherwise the operation select directly.
            strSQL = strSQL & "Union All "

            ' In single-surgery-head mode, the operation, resource and surgery-detail lines are
            ' wrapped in a grouped subquery. All of them take their description from the operation
            ' category (Ipc_Oper), so one surgery's lines on one date sum into one printed line.
            ' Theatre charges use Ipc_Ther and stay separate. The subquery opened here is closed
            ' by the Group By in the matching block further down.
            If bSingleSurgeryHead = True Then
                ' The wrapper names the union's columns in the same order. It sums all money
                ' columns and Taxper, and keeps Pk_Code and Mastpkcode as keys, so package and
                ' non-package lines never merge. Example: an operation of 10000 with discount 500
                ' and a resource of 2000 on the same date, with the same scheme flag and tax code,
                ' merge into gross 12000, discount 500 and net 11500.
                strSQL = strSQL & "SELECT   billmode, " & _
                         "  pcn_order, " & _
                         "  pc_code, " & _
                         "  pcc_desc, " & _
                         "  type, " & _
                         "  pdc_desc, " & _
                         "  scheme_desc, " & _
                         "  pdc_descorg, " & _
                         "  short_code, " & _
                         "  scheme_cptcode, " & _
                         "  Billperiod, " & _
                         "  billdate, " & _
                         "  qty, " & _
                         "  loose, " & _
                         "  Actloose, " & _
                         "  cpt_code, " & _
                         "  SUM(rate) rate, " & _
                         "  SUM(gross) gross, " & _
                         "  SUM(discount) discount, " & _
                         "  SUM(netamount) netamount, " & _
                         "  SUM(SchemeYptpay) SchemeYptpay, " & _
                         "  SUM(ptpay) ptpay, " & _
                         "  SUM(noninsurd) noninsurd, " & _
                         "  SUM(copay) copay, " & _
                         "  rpc_scheme, " & _
                         "  Taxonnet, " & _
                         "  Sum(taxper) Taxper, " & _
                         "  Tx_Code, " & _
                         "  Txc_Desc, " & _
             "  SUM(tottax) tottax, " & _
             "  SUM(sgst) sgst, " & _
             "  SUM(cgst) cgst, " & _
             "  SUM(tottaxch) tottaxch, " & _
             "  SUM(tottaxcr) tottaxcr, " & _
             "  Pk_Code,Mastpkcode, null ITC_BATCHNO, null ITD_EXPDATE " & _
             "  FROM   ("
            End If

            ' Each surgery becomes its own head, with the surgery code as Pc_Code, the surgery
            ' name as Pcc_Desc, and Type "3". Order 999 places surgeries after the ordinary
            ' categories when sorting by order.
            strSQL = strSQL & "Select '1' BillMode,999 Pcn_Order, " & _
                     "  Surmast.Sr_Code Pc_Code, " & _
                     "  Surmast.Src_Desc Pcc_Desc, " & _
                     "  '3' Type, " & _
                     "  (Select Initcap(Procategory.Pcc_Desc) " & _
                     "  From Procategory " & _
                     "  Where Pc_Code In " & _
                     "    (Select Ipparam.Ipc_Oper From Ipparam Where Mh_Code = ? " & _
                     "    ) " & _
                     "  ) Pdc_Desc, " & _
                     "  Null Scheme_Desc, " & _
                     "  (Select Initcap(Procategory.Pcc_Desc) " & _
                     "  From Procategory " & _
                     "  Where Pc_Code In " & _
                     "    (Select Ipparam.Ipc_Oper From Ipparam Where Mh_Code = ? " & _
                     "    ) " & _
                     "  ) Pdc_Descorg, " & _
                     "  Null Short_Code, " & _
                     "  Null Scheme_Cptcode, " & _
                     "  Null Billperiod, " & _
                     "  To_Char(Srd_Date,'dd/MM/yyyy') Billdate, " & _
                     "  1 Qty, " & _
                     "  0 Loose, " & _
                     "  0 Actloose, " & _
                     "  '' Cpt_Code, " & _
                     "  Nvl(Srn_Operation,0) Rate, " & _
                     "  Nvl(Srn_Operation,0) Gross, " & _
                     "  Nvl(Patsurgery.Srn_Operdis,0) Discount, " & _
                     "  (Nvl(Srn_Operation,0) - Nvl(Patsurgery.Srn_Operdis,0)) Netamount, " & _
                     "  ( DECODE(nvl(srn_operscheme,'Y'),'Y', (nvl(srn_operation,0) - (nvl(patsurgery.srn_operdis,0)+ nvl(srn_opercopayamt,0))),0 )) SchemeYptpay, " & _
                     "  (Decode(Nvl(Srn_Operscheme,'N'),'N',(Nvl(Srn_Operation,0) - Nvl(Patsurgery.Srn_Operdis,0)),Nvl(Srn_Opercopayamt,0))) Ptpay, " & _
                     "  (Decode(Nvl(Srn_Operscheme,'N'),'N',(Nvl(Srn_Operation,0) - Nvl(Patsurgery.Srn_Operdis,0)),0)) Noninsurd, " & _
                     "  (Decode(Nvl(Srn_Operscheme,'N'),'Y',Nvl(Srn_Opercopayamt,0),0)) Copay, " & _
                     "  Nvl(Srn_Operscheme,'N') Rpc_Scheme,Src_Taxonnet Taxonnet,Nvl(Srn_Opertaxper,0) Taxper,Src_Opertaxcode Tx_Code,Initcap(Txc_Desc) Txc_Desc,Nvl(Srn_Opertottaxch,0) + Nvl(Srn_Opertottaxcr,0) Tottax ," & _
                     "  Nvl(Srn_Opertaxsplit1,0) Sgst,Nvl(Srn_Opertaxsplit2,0) Cgst,"
            ' The two HoCode values belong to the Pdc_Desc and Pdc_Descorg subqueries, whose
            ' placeholders come before ipNo and dmcSlno in the text.
            OcmdRecords.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))
            OcmdRecords.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))
            ' Operation lines use the Srn_Oper columns and the operation's own flag,
            ' Srn_Operscheme, which stands in for Rpc_Scheme in every Decode and filter of this
            ' branch. Example: operation 10000 with discount 500 and co-pay 1000 under a scheme
            ' gives SchemeYptpay 8500, Ptpay and Copay 1000, and Noninsurd 0.
            If topUp = "TC" Then
                strSQL = strSQL & "Nvl(Srn_Opertottaxch,0) Tottaxch,Nvl(Srn_Opertottaxcr,0) Tottaxcr "
            ElseIf topUp = "OC" Then
                strSQL = strSQL & "Decode(Nvl(Srn_Operscheme,'N'),'N',0,Nvl(Srn_Opertottaxch,0)) Tottaxch,Decode(Nvl(Srn_Operscheme,'N'),'N',(Nvl(Srn_Opertottaxch,0) + Nvl(Srn_Opertottaxcr,0)),Nvl(Srn_Opertottaxcr,0)) Tottaxcr "
            Else
                strSQL = strSQL & "Nvl(Srn_Opertottaxch,0) Tottaxch,Nvl(Srn_Opertottaxcr,0) Tottaxcr "
            End If
            strSQL = strSQL & ",Patsurgery.Pk_Code,Null Mastpkcode ,null ITC_BATCHNO, null ITD_EXPDATE "
            ' Surmast is an inner join for the surgery name and code. Cancelled surgeries drop out
            ' through Src_Cancel, and Tax is optional.
            strSQL = strSQL & "  From Patsurgery,   Surmast,   Tax " & _
                              "Where Patsurgery.Sr_Code           = Surmast.Sr_Code " & _
                              "And Patsurgery.Src_Opertaxcode     = Tax.Tx_Code(+) " & _
                              "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                              "And Patsurgery.Ip_No               = ? " & _
                              "And Patsurgery.Dmc_Slno            = ? "
            OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
            OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")
            If sTax = "Y" Then
                strSQL = strSQL & "And Patsurgery.Src_Opertaxcode Is Not Null "
            End If
            If pkCode = "" Then
                strSQL = strSQL & "And Nvl(Patsurgery.Pk_Code,'N') = 'N' "
            Else
                strSQL = strSQL & "And Nvl(Patsurgery.Pk_Code,'N') = ? "
                OcmdRecords.Parameters.AddWithValue("?", pkCode)
            End If

            If topUp = "TC" Then
                strSQL = strSQL & "And Nvl(Srn_Operscheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                strSQL = strSQL & "And Nvl(Srn_Operscheme,'N') = 'N' "
            End If
            If bShowOnlyCreditPay And (topUp <> "TC") Then
                strSQL = strSQL & "And Nvl(Srn_Operscheme,'N') = 'Y' "
            End If
            ' Theatre charges, surgery resources and detail lines are listed only on the full
            ' bill, never on a package bill.
            If pkCode = "" Then
                ' The theatre line shares its operation's head (surgery code and name, Type "3").
                ' It uses the Srn_Theater amounts and the Srn_Therscheme flag, so one surgery can
                ' list an insured operation and an uninsured theatre charge.
                strSQL = strSQL & "Union All " & _
                                 "Select '1' BillMode,999 Pcn_Order, " & _
                                 "  Surmast.Sr_Code Pc_Code, " & _
                                 "  Surmast.Src_Desc Pcc_Desc, " & _
                                 "  '3' Type, " & _
                                 "  (Select Initcap(Procategory.Pcc_Desc) " & _
                                 "  From Procategory " & _
                                 "  Where Pc_Code In " & _
                                 "    (Select Ipparam.Ipc_Ther From Ipparam Where Mh_Code = ? " & _
                                 "    ) " & _
                                 "  ) Pdc_Desc, " & _
                                 "  Null Scheme_Desc, " & _
                                 "  (Select Initcap(Procategory.Pcc_Desc) " & _
                                 "  From Procategory " & _
                                 "  Where Pc_Code In " & _
                                 "    (Select Ipparam.Ipc_Ther From Ipparam Where Mh_Code = ? " & _
                                 "    ) " & _
                                 "  ) Pdc_Descorg, " & _
                                 "  Null Short_Code, " & _
                                 "  Null Scheme_Cptcode, " & _
                                 "  Null Billperiod, " & _
                                 "  To_Char(Srd_Date,'dd/MM/yyyy') Billdate, " & _
                                 "  1 Qty, " & _
                                 "  0 Loose, " & _
                                 "  0 Actloose, " & _
                                 "  '' Cpt_Code, " & _
                                 "  Nvl(Srn_Theater,0) Rate, " & _
                                 "  Nvl(Srn_Theater,0) Gross, " & _
                                 "  Nvl(Srn_Theardis,0) Discount, " & _
                                 "  (Nvl(Srn_Theater,0) - Nvl(Srn_Theardis,0)) Netamount, " & _
                                 " ( DECODE(nvl(srn_therscheme,'Y'),'Y', (nvl(srn_theater,0) " & _
                                 "- (nvl(srn_theardis,0) + nvl(srn_thercopayamt,0))),0 ) ) SchemeYptpay, " & _
                                 "  (Decode(Nvl(Srn_Therscheme,'N'),'N',(Nvl(Srn_Theater,0) - Nvl(Srn_Theardis,0)),Nvl(Srn_Thercopayamt,0))) Ptpay, " & _
                                 "  (Decode(Nvl(Srn_Therscheme,'N'),'N',(Nvl(Srn_Theater,0) - Nvl(Srn_Theardis,0)),0)) Noninsurd, " & _
                                 "  (Decode(Nvl(Srn_Therscheme,'N'),'Y',Nvl(Srn_Thercopayamt,0),0)) Copay, " & _
                                 "  Nvl(Srn_Therscheme,'N') Rpc_Scheme,Src_Taxonnet Taxonnet,Nvl(Srn_Theattaxper,0) Taxper,Src_Theattaxcode Tx_Code,Initcap(Txc_Desc) Txc_Desc,Nvl(Srn_Theattottaxch,0) + Nvl(Srn_Theattottaxcr,0) Tottax, " & _
                                 "  Nvl(Srn_Theattaxsplit1,0) Sgst,Nvl(Srn_Theattaxsplit2,0) Cgst,"
                ' Two HoCode values again, for the two Ipc_Ther subqueries whose marks come before
                ' Ip_No and Dmc_Slno in this branch's text.
                OcmdRecords.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))
                OcmdRecords.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))
                If topUp = "TC" Then
                    strSQL = strSQL & "Nvl(Srn_Theattottaxch,0) Tottaxch,Nvl(Srn_Theattottaxcr,0) Tottaxcr "
                ElseIf topUp = "OC" Then
                    strSQL = strSQL & "Decode(Nvl(Srn_Therscheme,'N'),'N',0,Nvl(Srn_Theattottaxch,0)) Tottaxch,Decode(Nvl(Srn_Therscheme,'N'),'N',(Nvl(Srn_Theattottaxch,0) + Nvl(Srn_Theattottaxcr,0)),Nvl(Srn_Theattottaxcr,0)) Tottaxcr "
                Else
                    strSQL = strSQL & "Nvl(Srn_Theattottaxch,0) Tottaxch,Nvl(Srn_Theattottaxcr,0) Tottaxcr "
                End If
                strSQL = strSQL & ",Patsurgery.Pk_Code,Null Mastpkcode , null ITC_BATCHNO, null ITD_EXPDATE"
                strSQL = strSQL & "  From Patsurgery,   Surmast,   Tax " & _
                                  "Where Patsurgery.Sr_Code           = Surmast.Sr_Code " & _
                                  "And Patsurgery.Src_Theattaxcode     = Tax.Tx_Code(+) " & _
                                  "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                                  "And Patsurgery.Ip_No               = ? " & _
                                  "And Patsurgery.Dmc_Slno            = ? "
                OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
                OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")

                If sTax = "Y" Then
                    strSQL = strSQL & "And Patsurgery.Src_Theattaxcode Is Not Null "
                End If
                If pkCode = "" Then
                    strSQL = strSQL & "And Nvl(Patsurgery.Pk_Code,'N') = 'N' "
                Else
                    strSQL = strSQL & "And Nvl(Patsurgery.Pk_Code,'N') = ? "
                    OcmdRecords.Parameters.AddWithValue("?", pkCode)
                End If

                If topUp = "TC" Then
                    strSQL = strSQL & "And Nvl(Srn_Therscheme,'N') = 'Y' "
                ElseIf topUp = "NI" Then
                    strSQL = strSQL & "And Nvl(Srn_Therscheme,'N') = 'N' "
                End If
                If bShowOnlyCreditPay And (topUp <> "TC") Then
                    strSQL = strSQL & "And Nvl(Srn_Therscheme,'N') = 'Y' "
                End If
            End If

            ' The closing Group By sits in this block, outside the pkCode test. The parenthesis
            ' opened by the wrapper is therefore closed even on a package print, where only the
            ' operation line lies inside it.
            If bSingleSurgeryHead = True Then
                If pkCode = "" Then
                    ' Only surgery resources of type "SR" and "AN" are included, and their tax
                    ' comes from the resource row. SchemeYptpay is fixed at 0 for these lines.
                    strSQL = strSQL & "Union All " & _
                                      "Select   '1' Billmode,   999 Pcn_Order,   Surmast.Sr_Code Pc_Code,   Surmast.Src_Desc Pcc_Desc,   '3' Type,   Initcap(Procategory.Pcc_Desc) Pdc_Desc,   Null Scheme_Desc,   Initcap(Procategory.Pcc_Desc) Pdc_Descorg,   Null Short_Code,   Null Scheme_Cptcode,   Null Billperiod,   To_Char(Patsurgery.Srd_Date,'dd/MM/yyyy') Billdate,   " & _
                                      "1 Qty,   0 Loose,   0 Actloose,   '' Cpt_Code,   " & _
                                      "Nvl(Patsurgeryresourcesdetl.Srn_Gross,0) Rate,   " & _
                                      "Nvl(Patsurgeryresourcesdetl.Srn_Gross,0) Gross,   " & _
                                      "Nvl(Patsurgeryresourcesdetl.Srn_Discount,0) Discount,   " & _
                                      "Nvl(Patsurgeryresourcesdetl.Srn_Netamount,0) Netamount,   " & _
                                      "0 SchemeYptpay,   " & _
                                      "( Decode(Nvl(Src_Insured,'N'),'N',Nvl(Patsurgeryresourcesdetl.Srn_Netamount,0),Nvl(Patsurgeryresourcesdetl.Srn_Copayamt,0) ) ) Ptpay,   ( Decode(Nvl(Src_Insured,'N'),'N',Nvl(Patsurgeryresourcesdetl.Srn_Netamount,0),0) ) Noninsurd,   ( Decode(Nvl(Src_Insured,'N'),'Y',Nvl(Patsurgeryresourcesdetl.Srn_Copayamt,0),0) ) Copay,   Nvl(Src_Insured,'N') Rpc_Scheme,   Src_Taxonnet Taxonnet,   Nvl(Srn_Taxper,0) Taxper,   Src_Taxcode Tx_Code,   Initcap(Txc_Desc) Txc_Desc,   Nvl(Srn_Tottaxch,0) + Nvl(Srn_Tottaxcr,0) Tottax,   Nvl(Srn_Taxsplit1,0) Sgst,   Nvl(Srn_Taxsplit2,0) Cgst, "
                    ' Resource lines read insurance from Src_Insured. It is used in place of
                    ' Rpc_Scheme for the shares, the tax split and the coverage filters.
                    If topUp = "TC" Then
                        strSQL = strSQL & "Nvl(Srn_Tottaxch,0) Tottaxch,Nvl(Srn_Tottaxcr,0) Tottaxcr "
                    ElseIf topUp = "OC" Then
                        strSQL = strSQL & "Decode(Nvl(Src_Insured,'N'),'N',0,Nvl(Srn_Tottaxch,0)) Tottaxch,Decode(Nvl(Src_Insured,'N'),'N',(Nvl(Srn_Tottaxch,0) + Nvl(Srn_Tottaxcr,0)),Nvl(Srn_Tottaxcr,0)) Tottaxcr "
                    Else
                        strSQL = strSQL & "Nvl(Srn_Tottaxch,0) Tottaxch,Nvl(Srn_Tottaxcr,0) Tottaxcr "
                    End If
                    strSQL = strSQL & ",Patsurgery.Pk_Code,Null Mastpkcode, null ITC_BATCHNO, null ITD_EXPDATE "
                    ' The operation category here comes from Ipparam of the surgery's hospital
                    ' (Ptc_Mhcode), while the operation line's description uses the session's
                    ' HoCode. The lines merge only when both give the same description.
                    strSQL = strSQL & "  From   Patsurgeryresourcesdetl,   Patsurgery,   Procategory,   Surmast,   Ipparam,   Tax " & _
                                      "Where   Patsurgery.Sr_Code = Surmast.Sr_Code " & _
                                      "  And   Patsurgery.Sr_Slno = Patsurgeryresourcesdetl.Sr_Slno " & _
                                      "  And   Patsurgeryresourcesdetl.Src_Type In ('SR','AN') " & _
                                      "  And   Procategory.Pc_Code = Ipparam.Ipc_Oper " & _
                                      "  And   Ipparam.Mh_Code = Patsurgery.Ptc_Mhcode " & _
                                      "  And   Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                                      "  And   Patsurgery.Ip_No = ?  " & _
                                      " And   Patsurgery.Dmc_Slno = ?  " & _
                                      " And   Patsurgeryresourcesdetl.Src_Taxcode = Tax.Tx_Code(+) "
                    ' Only ipNo and dmcSlno are bound. The hospital link goes through Ptc_Mhcode
                    ' instead of a HoCode mark.
                    OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
                    OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")
                    If sTax = "Y" Then
                        strSQL = strSQL & "And Patsurgeryresourcesdetl.Src_Taxcode Is Not Null "
                    End If
                    If pkCode = "" Then
                        strSQL = strSQL & "And Nvl(Patsurgery.Pk_Code,'N') = 'N' "
                    Else
                        strSQL = strSQL & "And Nvl(Patsurgery.Pk_Code,'N') = ? "
                        OcmdRecords.Parameters.AddWithValue("?", pkCode)
                    End If
                    If topUp = "TC" Then
                        strSQL = strSQL & "And Nvl(Src_Insured,'N') = 'Y' "
                    ElseIf topUp = "NI" Then
                        strSQL = strSQL & "And Nvl(Src_Insured,'N') = 'N' "
                    End If
                    If bShowOnlyCreditPay And (topUp <> "TC") Then
                        strSQL = strSQL & "And Nvl(Src_Insured,'N') = 'Y' "
                    End If

                    ' In this mode, only surgery detail lines in the hospital's Mhc_Acpccode
                    ' categories are taken, and they print under the operation category so they
                    ' merge with the operation line.
                    strSQL = strSQL & "Union All " & _
                                      "Select '1' BillMode,999 Pcn_Order,   Surmast.Sr_Code Pc_Code,   Surmast.Src_Desc Pcc_Desc,   '3' Type,   Initcap(Procategory.Pcc_Desc) Pdc_Desc,   Null Scheme_Desc,   Initcap(Procategory.Pcc_Desc) Pdc_Descorg,   Null Short_Code,   Null Scheme_Cptcode,   Null Billperiod,   " & _
                                      "To_Char(Patsurdetl.Srd_Date,'dd/MM/yyyy') Billdate,   1 Qty,   0 Loose,   0 Actloose,   '' Cpt_Code,   Nvl(Patsurdetl.Srn_Amount,0) Rate,   Nvl(Patsurdetl.Srn_Amount,0) Gross,   Nvl(Patsurdetl.Srn_Discount,0) Discount,   Nvl(Patsurdetl.Srn_Amount,0)                                  - Nvl(Patsurdetl.Srn_Discount,0) Netamount,  " & _
                                      "( DECODE(nvl(rpc_scheme,'Y'),'Y', (nvl(patsurdetl.srn_amount,0) - (nvl(patsurdetl.srn_discount,0)+ nvl(patsurdetl.rpn_copayment,0))), 0) ) SchemeYptpay,  " & _
                                      " (Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0)),Nvl(Patsurdetl.Rpn_Copayment,0))) Ptpay,   (Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0)),0)) Noninsurd,   " & _
                                      "(Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Patsurdetl.Rpn_Copayment,0),0)) Copay,   Nvl(Rpc_Scheme,'N') Rpc_Scheme,Src_Taxonnet Taxonnet,0 Taxper,Null Tx_Code,Null Txc_Desc,Nvl(Psn_Tottaxch,0) + Nvl(Psn_Tottaxcr,0) Tottax ,  " & _
                                      "Nvl(Psn_Tottaxsplit1,0) Sgst,Nvl(Psn_Tottaxsplit2,0) Cgst,"
                    If topUp = "TC" Then
                        strSQL = strSQL & "Nvl(Psn_Tottaxch,0) Tottaxch,Nvl(Psn_Tottaxcr,0) Tottaxcr "
                    ElseIf topUp = "OC" Then
                        strSQL = strSQL & "Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Psn_Tottaxch,0)) Tottaxch,Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Psn_Tottaxch,0) + Nvl(Psn_Tottaxcr,0)),Nvl(Psn_Tottaxcr,0)) Tottaxcr "
                    Else
                        strSQL = strSQL & "Nvl(Psn_Tottaxch,0) Tottaxch,Nvl(Psn_Tottaxcr,0) Tottaxcr "
                    End If
                    strSQL = strSQL & ",Patsurgery.Pk_Code,Null Mastpkcode,  null ITC_BATCHNO, null ITD_EXPDATE "
                    ' The allowed detail categories come from Multihospital for the surgery's
                    ' hospital, and both the surgery and the detail line must be uncancelled. No
                    ' tax table is joined: Taxper is 0 and the tax code is null, while the
                    ' detail's tax amounts are still carried.
                    strSQL = strSQL & "  From Patsurdetl,   Patsurgery,   Procategory, Surmast, Ipparam " & _
                            "Where Patsurgery.Sr_Code           = Surmast.Sr_Code " & _
                            "And Patsurgery.Sr_Slno             = Patsurdetl.Sr_Slno " & _
                            "And Procategory.Pc_Code            = Ipparam.Ipc_Oper " & _
                            "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                            "And Nvl(Patsurdetl.Src_Cancel,'N') = 'N' " & _
                            "And Patsurdetl.Pc_Code In (Select Mhc_Acpccode From Multihospital Where Mh_Code = Patsurgery.Ptc_Mhcode) " & _
                            "And Ipparam.Mh_Code = Patsurgery.Ptc_Mhcode " & _
                            "And Patsurgery.Ip_No               = ? " & _
                            "And Patsurgery.Dmc_Slno            = ? "
                    ' Again only ipNo and dmcSlno are bound. The Multihospital subquery is
                    ' correlated with the surgery row and needs no value of its own.
                    OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
                    OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")

                    If pkCode = "" Then
                        strSQL = strSQL & "And Nvl(Patsurgery.Pk_Code,'N') = 'N' "
                    Else
                        strSQL = strSQL & "And Nvl(Patsurgery.Pk_Code,'N') = ? "
                        OcmdRecords.Parameters.AddWithValue("?", pkCode)
                    End If

                    If topUp = "TC" Then
                        strSQL = strSQL & "And Nvl(Patsurdetl.Rpc_Scheme,'N') = 'Y' "
                    ElseIf topUp = "NI" Then
                        strSQL = strSQL & "And Nvl(Patsurdetl.Rpc_Scheme,'N') = 'N' "
                    End If
                    If bShowOnlyCreditPay And (topUp <> "TC") Then
                        strSQL = strSQL & "And Nvl(Patsurdetl.Rpc_Scheme,'N') = 'Y' "
                    End If

                End If
                ' Taxper is summed rather than grouped here, so lines with different rates still
                ' merge into one surgery line.
                strSQL = strSQL & " )  Group By Billmode,Pcn_Order,Pc_Code,Pcc_Desc,Type,Pdc_Desc,Scheme_Desc,Pdc_Descorg," & _
                            " Short_Code,Scheme_Cptcode,Billperiod,Billdate,Qty,Loose,Actloose,Cpt_Code, Rpc_Scheme,Taxonnet,Tx_Code,Txc_Desc,Pk_Code,Mastpkcode "
            Else

                ' Outside single-head mode, each surgery detail line prints under its own category
                ' description.
                If pkCode = "" Then
                    ' Outside single-head mode, every uncancelled detail line is listed whatever
                    ' its category, with no Mhc_Acpccode restriction. Like the single-head
                    ' variant, it reports Taxper 0 and a null tax code.
                    strSQL = strSQL & "Union All " & _
                                      "Select '1' BillMode,999 Pcn_Order, " & _
                                      "Surmast.Sr_Code Pc_Code, " & _
                                      "Surmast.Src_Desc Pcc_Desc, " & _
                                      "'3' Type, " & _
                                      "Initcap(Procategory.Pcc_Desc) Pdc_Desc, " & _
                                      "Null Scheme_Desc, " & _
                                      "Initcap(Procategory.Pcc_Desc) Pdc_Descorg, " & _
                                      "Null Short_Code, " & _
                                      "Null Scheme_Cptcode, " & _
                                      "Null Billperiod, " & _
                                      "To_Char(Patsurdetl.Srd_Date,'dd/MM/yyyy') Billdate, " & _
                                      "1 Qty, " & _
                                      "0 Loose, " & _
                                      "0 Actloose, " & _
                                      "'' Cpt_Code, " & _
                                      "Nvl(Patsurdetl.Srn_Amount,0) Rate, " & _
                                      "Nvl(Patsurdetl.Srn_Amount,0) Gross, " & _
                                      "Nvl(Patsurdetl.Srn_Discount,0) Discount, " & _
                                      "Nvl(Patsurdetl.Srn_Amount,0)                                  - Nvl(Patsurdetl.Srn_Discount,0) Netamount, " & _
                                      "(DECODE(nvl(rpc_scheme,'Y'),'Y', (nvl(patsurdetl.srn_amount,0) - (nvl(patsurdetl.srn_discount,0)+ nvl(patsurdetl.rpn_copayment,0))),0)) SchemeYptpay, " & _
                                      "(Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0)),Nvl(Patsurdetl.Rpn_Copayment,0))) Ptpay, " & _
                                      "(Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0)),0)) Noninsurd, " & _
                                      "(Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Patsurdetl.Rpn_Copayment,0),0)) Copay, " & _
                                      "Nvl(Rpc_Scheme,'N') Rpc_Scheme,Src_Taxonnet Taxonnet,0 Taxper,Null Tx_Code,Null Txc_Desc,Nvl(Psn_Tottaxch,0) + Nvl(Psn_Tottaxcr,0) Tottax ,Nvl(Psn_Tottaxsplit1,0) Sgst,Nvl(Psn_Tottaxsplit2,0) Cgst,"
                    If topUp = "TC" Then
                        strSQL = strSQL & "Nvl(Psn_Tottaxch,0) Tottaxch,Nvl(Psn_Tottaxcr,0) Tottaxcr "
                    ElseIf topUp = "OC" Then
                        strSQL = strSQL & "Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Psn_Tottaxch,0)) Tottaxch,Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Psn_Tottaxch,0) + Nvl(Psn_Tottaxcr,0)),Nvl(Psn_Tottaxcr,0)) Tottaxcr "
                    Else
                        strSQL = strSQL & "Nvl(Psn_Tottaxch,0) Tottaxch,Nvl(Psn_Tottaxcr,0) Tottaxcr "
                    End If
                    strSQL = strSQL & ",Patsurgery.Pk_Code,Null Mastpkcode , null ITC_BATCHNO, null ITD_EXPDATE "
                    strSQL = strSQL & " From Patsurdetl, Patsurgery, Procategory,  " & _
                            " Surmast " & _
                            "Where Patsurgery.Sr_Code           = Surmast.Sr_Code " & _
                            "And Patsurgery.Sr_Slno             = Patsurdetl.Sr_Slno " & _
                            "And Procategory.Pc_Code            = Patsurdetl.Pc_Code " & _
                            "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                            "And Nvl(Patsurdetl.Src_Cancel,'N') = 'N' " & _
                            "And Patsurgery.Ip_No               = ? " & _
                            "And Patsurgery.Dmc_Slno            = ? "
                    OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
                    OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")

                    If pkCode = "" Then
                        strSQL = strSQL & "And Nvl(Patsurgery.Pk_Code,'N') = 'N' "
                    Else
                        strSQL = strSQL & "And Nvl(Patsurgery.Pk_Code,'N') = ? "
                        OcmdRecords.Parameters.AddWithValue("?", pkCode)
                    End If

                    If topUp = "TC" Then
                        strSQL = strSQL & "And Nvl(Patsurdetl.Rpc_Scheme,'N') = 'Y' "
                    ElseIf topUp = "NI" Then
                        strSQL = strSQL & "And Nvl(Patsurdetl.Rpc_Scheme,'N') = 'N' "
                    End If
                    If bShowOnlyCreditPay And (topUp <> "TC") Then
                        strSQL = strSQL & "And Nvl(Patsurdetl.Rpc_Scheme,'N') = 'Y' "
                    End If

                End If
            End If

            ' Everything from here to the end of the union is included only when no package is
            ' asked for. This covers other surgery items, packages, canteen credit, refunds and
            ' medicine returns.
            If pkCode = "" Then
                ' Other surgery items are priced per product line. Qty and Rate come from the row,
                ' Gross is rebuilt as Pdn_Amount plus discount, and Pdn_Amount is the net. For
                ' example, amount 900 with discount 100 gives gross 1000 and net 900. With a
                ' scheme co-pay of 90, SchemeYptpay is 810.
                strSQL = strSQL & "Union All " & _
                                  "Select '1' BillMode,999 Pcn_Order,   Surmast.Sr_Code Pc_Code,   Surmast.Src_Desc Pcc_Desc,   '3' Type,   Initcap(Prodescription.Pdc_Desc) Pdc_Desc,   Null Scheme_Desc,   Initcap(Prodescription.Pdc_Desc) Pdc_Descorg,   Null Short_Code,   Null Scheme_Cptcode,   Null Billperiod,   " & _
                                  "To_Char(Patsurother.Srd_Date,'dd/MM/yyyy') Billdate,   Nvl(Srn_Qty,0) Qty,   0 Loose,   0 Actloose,   Prodescription.Cpt_Code,   Nvl(Patsurother.Srn_Rate,0) Rate,   Nvl(Patsurother.Pdn_Amount,0) + Nvl(Patsurother.Srn_Discount,0) Gross,   Nvl(Patsurother.Srn_Discount,0) Discount,   Nvl(Patsurother.Pdn_Amount,0) Netamount,   " & _
                                  "(DECODE(nvl(rpc_scheme,'Y'),'Y', (nvl(patsurother.pdn_amount,0) - nvl(patsurother.rpn_copayment,0) ),0 ) ) SchemeYptpay,  " & _
                                  "(Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patsurother.Pdn_Amount,0)),Nvl(Patsurother.Rpn_Copayment,0))) Ptpay,   (Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patsurother.Pdn_Amount,0)),0)) Noninsurd,   " & _
                                  "(Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Patsurother.Rpn_Copayment,0),0)) Copay,   Nvl(Rpc_Scheme,'N') Rpc_Scheme,Src_Taxonnet Taxonnet,Nvl(Psn_Taxper,0) Taxper,Patsurother.Psc_Taxcode Tx_Code,Initcap(Txc_Desc) Txc_Desc,Nvl(Psn_Tottaxch,0) + Nvl(Psn_Tottaxcr,0) Tottax,   Nvl(Psn_Taxsplit1,0) Sgst,Nvl(Psn_Taxsplit2,0) Cgst,"
                If topUp = "TC" Then
                    strSQL = strSQL & "Nvl(Psn_Tottaxch,0) Tottaxch,Nvl(Psn_Tottaxcr,0) Tottaxcr "
                ElseIf topUp = "OC" Then
                    strSQL = strSQL & "Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Psn_Tottaxch,0)) Tottaxch,Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Psn_Tottaxch,0) + Nvl(Psn_Tottaxcr,0)),Nvl(Psn_Tottaxcr,0)) Tottaxcr "
                Else
                    strSQL = strSQL & "Nvl(Psn_Tottaxch,0) Tottaxch,Nvl(Psn_Tottaxcr,0) Tottaxcr "
                End If
                strSQL = strSQL & ",Patsurgery.Pk_Code,Null Mastpkcode, null ITC_BATCHNO, null ITD_EXPDATE "
                ' Both the surgery and the item must be uncancelled. Package filtering reads the
                ' parent surgery's Pk_Code, not the item's.
                strSQL = strSQL & "  From Patsurother,   Patsurgery,   Prodescription,   Surmast,   Tax " & _
                                "Where Patsurgery.Sr_Code            = Surmast.Sr_Code " & _
                                "And Patsurgery.Sr_Slno              = Patsurother.Sr_Slno " & _
                                "And Prodescription.Pd_Code          = Patsurother.Pd_Code " & _
                                "And Patsurother.Psc_Taxcode         = Tax.Tx_Code(+) " & _
                                "And Nvl(Patsurgery.Src_Cancel,'N')  = 'N' " & _
                                "And Nvl(Patsurother.Src_Cancel,'N') = 'N' " & _
                                "And Patsurgery.Ip_No                = ? " & _
                                "And Patsurgery.Dmc_Slno             = ? "
                OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
                OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")
                If sTax = "Y" Then
                    strSQL = strSQL & "And Patsurother.Psc_Taxcode Is Not Null "
                End If
                If pkCode = "" Then
                    strSQL = strSQL & "And Nvl(Patsurgery.Pk_Code,'N') = 'N' "
                Else
                    strSQL = strSQL & "And Nvl(Patsurgery.Pk_Code,'N') = ? "
                    OcmdRecords.Parameters.AddWithValue("?", pkCode)
                End If
                If topUp = "TC" Then
                    strSQL = strSQL & "And Nvl(Patsurother.Rpc_Scheme,'N') = 'Y' "
                ElseIf topUp = "NI" Then
                    strSQL = strSQL & "And Nvl(Patsurother.Rpc_Scheme,'N') = 'N' "
                End If
                If bShowOnlyCreditPay And (topUp <> "TC") Then
                    strSQL = strSQL & "And Nvl(Patsurother.Rpc_Scheme,'N') = 'Y' "
                End If
                ' Each package taken on this discharge is one line of Type "4" under the fixed
                ' head "99999", with no tax. Only packages with Dsc_Pkstatus "Y" are listed.
                strSQL = strSQL & "Union All " & _
                                  "Select '1' Billmode, 999 Pcn_Order, '99999' Pc_Code, " & _
                                  "'Package' Pcc_Desc, " & _
                                  "'4' Type, " & _
                                  "Initcap(Packagemaster.Pkc_Desc) Pdc_Desc, " & _
                                  "Null Scheme_Desc, " & _
                                  "Initcap(Packagemaster.Pkc_Desc) Pdc_Descorg, " & _
                                  "Null Short_Code, " & _
                                  "Null Scheme_Cptcode, " & _
                                  "Null Billperiod, " & _
                                  "To_Char(Disbilldetl.Dmd_Date,'dd/MM/yyyy') Billdate, " & _
                                  "1 Qty, " & _
                                  "0 Loose, " & _
                                  "0 Actloose, " & _
                                  "'' Cpt_Code, " & _
                                  "Nvl(Disbilldetl.Dsn_Packageamt,0) Rate, " & _
                                  "Nvl(Disbilldetl.Dsn_Packageamt,0) Gross, " & _
                                  "0 Discount, " & _
                                  "Nvl(Disbilldetl.Dsn_Packageamt,0) Netamount, " & _
                                  "(NVL(disbilldetl.dsn_packageamt,0) - NVL(disbilldetl.rpn_copayment,0)) SchemeYptpay," & _
                                  "Nvl(Disbilldetl.Dsn_Notinsured,0) Ptpay, " & _
                                  "Nvl(Disbilldetl.Dsn_Notinsured,0) Noninsurd, " & _
                                  "Nvl(Disbilldetl.Rpn_Copayment,0) Copay, " & _
                                  "'' Rpc_Scheme, " & _
                                  "Null Taxonnet, " & _
                                  "0 Taxper, " & _
                                  "Null Tx_Code, " & _
                                  "Null Txc_Desc, " & _
                                  "0 Tottax, " & _
                                  "0 Sgst, " & _
                                  "0 Cgst, " & _
                                  "0 Tottaxch, " & _
                                  "0 Tottaxcr, " & _
                                  "Disbilldetl.Pk_Code,Null Mastpkcode , null ITC_BATCHNO, null ITD_EXPDATE " & _
                                  "  From Patient_Packagedetl, " & _
                                  "Disbillmast, " & _
                                  "Disbilldetl, " & _
                                  "Packagemaster " & _
                                  "Where Disbillmast.Ip_No = Patient_Packagedetl.Ip_No And " & _
                                  "  Disbilldetl.Pk_Code = Patient_Packagedetl.Pk_Code And " & _
                                  "  Packagemaster.Pk_Code = Patient_Packagedetl.Pk_Code And " & _
                                  "  Disbillmast.Dmc_Slno = Disbilldetl.Dmc_Slno And " & _
                                  "  Disbillmast.Ip_No = ? And " & _
                                  "  Disbillmast.Dmc_Slno = ? And " & _
                                  "  Nvl(Disbilldetl.Dsc_Pkstatus,'N') = 'Y'"
                OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
                ' Ptpay and Noninsurd both read Dsn_Notinsured, and SchemeYptpay is the package
                ' amount minus its co-payment. For example, a package of 50000 with co-payment
                ' 5000 gives SchemeYptpay 45000. Packages are joined through Patient_Packagedetl,
                ' so only packages recorded for this admission appear.
                OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")

                ' For packages, scheme coverage is read from the non-insured amount. "TC" and
                ' credit-only keep fully insured packages, and "NI" keeps packages with any
                ' non-insured part.
                If topUp = "TC" Then
                    ' Example: a package with a non-insured amount of 0 is kept for "TC" and for
                    ' credit-only. One with a non-insured amount of 2000 is kept only for "NI".
                    ' "OC" and other values keep both.
                    strSQL = strSQL & "And Nvl(Disbilldetl.Dsn_Notinsured,0) = 0 "
                ElseIf topUp = "NI" Then
                    strSQL = strSQL & "And Nvl(Disbilldetl.Dsn_Notinsured,0) > 0 "
                End If
                If bShowOnlyCreditPay And (topUp <> "TC") Then
                    strSQL = strSQL & "And Nvl(Disbilldetl.Dsn_Notinsured,0) = 0 "
                End If

                ' Canteen credit is added only when IPC_PASTRY is "Y". Only uncancelled,
                ' uncollected bills of pay type "PT" are taken, each shown as one line with its
                ' bill number and date. The whole amount goes to the patient share.
                If s1 = "Y" Then
                    ' Canteen lines take the category named by IPPARAM.IPC_CANTEENCODE for the
                    ' session's hospital. They always use that category's bill head if one is
                    ' mapped, whatever sHideDisbillHead says. The credit amount is the net, and
                    ' gross adds the bill discount back.
                    strSQL = strSQL & " Union All " & _
                            "Select " & _
                             "'1' Billmode, " & _
                              "Procategory.Pcn_Order, " & _
                              "Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pc_Code,'HD' || Disbillheadmast.Hd_Code) Pc_Code, " & _
                              "Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pcc_Desc,Disbillheadmast.Hd_Name) Pcc_Desc, " & _
                              "'1' Type, " & _
                             " 'BillNo'|| ' : ' ||  PSBILLHDR.BillNo||' Date ' ||' - ' || To_Char(PSBILLHDR.BillDate,'dd/MM/yyyy') Pdc_Desc, " & _
                              "Null Scheme_Desc, " & _
                             "'BillNo'|| ' : ' || PSBILLHDR.BillNo||' Date' ||' - '  ||To_Char(PSBILLHDR.BillDate,'dd/MM/yyyy') Pdc_Descorg , " & _
                              "Null Short_Code, " & _
                              "Null Scheme_Cptcode, " & _
                              "Null Billperiod, " & _
                              "To_Char(PSBILLHDR.BillDate,'dd/MM/yyyy') Billdate, " & _
                              "1 Qty, " & _
                              "0 Loose, " & _
                              "0 Actloose, " & _
                              "'' Cpt_Code, " & _
                              "Nvl(PSBILLHDR.CreditAmount,0) Rate, " & _
                              "NVL(PSBILLHDR.creditamount,0)+NVL(PSBILLHDR.DISCAMOUNT,0) Gross, " & _
                              "NVL(PSBILLHDR.DISCAMOUNT,0) Discount, " & _
                              "NVL(PSBILLHDR.creditamount,0)  Netamount, " & _
                              " 0 SchemeYptpay, " & _
                              "NVL(PSBILLHDR.creditamount,0)  Ptpay, " & _
                              "NVL(PSBILLHDR.creditamount,0) Noninsurd, " & _
                              "0 Copay, " & _
                              "'' Rpc_Scheme, " & _
                              "Null Taxonnet, " & _
                              "0 Taxper, " & _
                              "Null Tx_Code, " & _
                              "Null Txc_Desc, " & _
                              "0 Tottax, " & _
                              "0 Sgst, " & _
                              "0 Cgst, " & _
                              "0 Tottaxch, " & _
                              "0 Tottaxcr, " & _
                              "Null Pk_Code,Null Mastpkcode, null ITC_BATCHNO, null ITD_EXPDATE " & _
                              "  From " & sPastryUser & "PSBILLHDR PSBILLHDR ," & _
                              "IPPARAM,Procategory,  " & _
                              "Disbillheadmast, " & _
                              "Disbillheaddetl " & _
                              " Where " & _
                            " IPPARAM.IPC_CANTEENCODE = PROCATEGORY.PC_CODE    " & _
                            " And   Disbillheadmast.Hd_Code(+) = Disbillheaddetl.Hd_Code  " & _
                            " And   Disbillheaddetl.Pc_Code(+) = Procategory.Pc_Code and  PSBILLHDR.paytype='PT' and nvl(PSBILLHDR.cancelled,'N')='N'  " & _
                            " And   PSBILLHDR.collected ='N' " & _
                            "and PSBILLHDR.Ip_No = ? And   PSBILLHDR.Dmc_Slno = ? and  IPPARAM.Mh_Code = ? "
                    ' Binding order follows the text: ipNo, then dmcSlno, then the HoCode for
                    ' IPPARAM.
                    OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
                    OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")
                    OcmdRecords.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))

                End If

                ' Refunds and returns carry BillMode "2". Ordering by column 1 therefore always
                ' places them after every charge.
                strSQL = strSQL & "Union All " & _
                                  "Select '2' BillMode, "
                ' Refund heads use the service rule, driven by sHideDisbillHead alone, so a refund
                ' prints under the same head its category gets on the service side.
                If sHideDisbillHead = "Y" Then
                    strSQL = strSQL & "  Procategory.Pcn_Order, " & _
                                      "  Procategory.Pc_Code Pc_Code, " & _
                                      "  Procategory.Pcc_Desc Pcc_Desc, "
                Else
                    strSQL = strSQL & "  Decode(Nvl(Disbillheadmast.Hd_Order,0),0,Nvl(Procategory.Pcn_Order,0),Nvl(Disbillheadmast.Hd_Order,0)) Pcn_Order, " & _
                                      "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pc_Code,'HD' || Disbillheadmast.Hd_Code) Pc_Code, " & _
                                      "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pcc_Desc,Disbillheadmast.Hd_Name) Pcc_Desc, "
                End If
                ' Type "5" marks refunds. The amounts are the refund's own quantity, rate,
                ' discount and net. The scheme split mirrors the bill branch, with Rpn_Rtcopayment
                ' and Rpn_Rtdeduct in place of the bill's co-payment and deduction.
                strSQL = strSQL & "'5' Type, " & _
                                 "  Initcap(Pdc_Desc) Pdc_Desc, " & _
                                 "  Initcap(Schemedetl.Scheme_Desc) Scheme_Desc, " & _
                                 "  Initcap(Pdc_Desc) Pdc_Descorg, " & _
                                 "  Schemedetl.Short_Code, " & _
                                 "  Schemedetl.Scheme_Cptcode, " & _
                                 "  Null Billperiod, " & _
                                 "  To_Char(Refundbilldetl.Rfd_Date,'dd/MM/yyyy') Billdate, " & _
                                 "  Nvl(Refundbilldetl.Rfn_Qty,0) Qty, " & _
                                 "  0 Loose, " & _
                                 "  0 Actloose, " & _
                                 "  Prodescription.Cpt_Code, " & _
                                 "  Nvl(Refundbilldetl.Pdn_Rate,0) Rate, " & _
                                 "  Nvl(Refundbilldetl.Rfn_Qty,0) * Nvl(Refundbilldetl.Pdn_Rate,0) Gross, " & _
                                 "  Nvl(Refundbilldetl.Rfn_Disamt,0) Discount, " & _
                                 "  Nvl(Refundbilldetl.Rfn_Netamt,0) Netamount, " & _
                                 "  DECODE(nvl(refundbilldetl.rpc_scheme,'Y'),'Y', " & _
                                 "(nvl(rfn_netamt,0) - (nvl(rpn_rtcopayment,0) + nvl(rpn_rtdeduct,0))),0 ) SchemeYptpay, " & _
                                 " Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Rfn_Netamt,0)),Nvl(Rpn_Rtcopayment,0)+Nvl(Rpn_Rtdeduct,0)) Ptpay, " & _
                                 "  Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Rfn_Netamt,0)),0) Noninsurd, " & _
                                 "  Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'Y',Nvl(Rpn_Rtcopayment,0)+Nvl(Rpn_Rtdeduct,0),0) Copay, " & _
                                 "  Nvl(Refundbilldetl.Rpc_Scheme,'N') Rpc_Scheme,Bmc_Taxonnet Taxonnet,Nvl(Rfn_Taxper,0) Taxper,Refundbilldetl.Rfc_Taxcode Tx_Code,Initcap(Txc_Desc) Txc_Desc,Nvl(Rfn_Tottaxch,0) + Nvl(Rfn_Tottaxcr,0) Tottax,   Nvl(Rfn_Taxsplit1,0) Sgst,Nvl(Rfn_Taxsplit2,0) Cgst,"
                If topUp = "TC" Then
                    strSQL = strSQL & "Nvl(Rfn_Tottaxch,0) Tottaxch,Nvl(Rfn_Tottaxcr,0) Tottaxcr "
                ElseIf topUp = "OC" Then
                    strSQL = strSQL & "Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Rfn_Tottaxch,0)) Tottaxch,Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Rfn_Tottaxch,0) + Nvl(Rfn_Tottaxcr,0)),Nvl(Rfn_Tottaxcr,0)) Tottaxcr "
                Else
                    strSQL = strSQL & "Nvl(Rfn_Tottaxch,0) Tottaxch,Nvl(Rfn_Tottaxcr,0) Tottaxcr "
                End If
                ' Pk_Code comes from the original bill line, so a refund's package tag follows the
                ' line it reverses.
                strSQL = strSQL & ",Billdetl.Pk_Code,Null Mastpkcode, null ITC_BATCHNO, null ITD_EXPDATE "
                ' A refund is tied to its original bill line by bill serial, item code and
                ' Bmc_Cnt. The same package rule as for bills applies.
                strSQL = strSQL & " From Refundbilldetl,   Billmast,   Billdetl,   Procategory,   Prodescription,   Disbillheadmast,   Disbillheaddetl,   Progroup,   Schemedetl,   Tax " & _
                                "Where Refundbilldetl.Bmc_Slno          = Billmast.Bmc_Slno " & _
                                "And Billdetl.Bmc_Slno                  = Refundbilldetl.Bmc_Slno " & _
                                "And Billdetl.Pd_Code                   = Refundbilldetl.Pd_Code " & _
                                "And Billdetl.Bmc_Cnt                   = Refundbilldetl.Bmc_Cnt " & _
                                "And Refundbilldetl.Pd_Code             = Prodescription.Pd_Code " & _
                                "And Prodescription.Pg_Code             = Progroup.Pg_Code " & _
                                "And Progroup.Pc_Code                   = Procategory.Pc_Code " & _
                                "And Billmast.Ip_No                     = ? " & _
                                "And Billmast.Dmc_Slno                  = ? " & _
                                "And Schemedetl.Pd_Code(+)              = Prodescription.Pd_Code " & _
                                "And Refundbilldetl.Rfc_Taxcode         = Tax.Tx_Code(+) " & _
                                "And Schemedetl.Sc_Code(+)              = ? " & _
                                "And Disbillheadmast.Hd_Code(+) = Disbillheaddetl.Hd_Code " & _
                                "And Disbillheaddetl.Pc_Code(+) = Procategory.Pc_Code " & _
                                "And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N' " & _
                                "And Nvl(Billmast.Bmc_Cancel,'N')       = 'N' And (Nvl(Billdetl.Pk_Code,'N') = 'N' Or (Billdetl.Pk_Code IS NOT NULL  AND Billmast.Pk_Code IS NOT NULL)) "
                OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
                OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")
                ' Bound in the order of the Ip_No, Dmc_Slno and Sc_Code marks of the refund Where
                ' text. There is no pkCode mark here, because this whole block runs only when
                ' pkCode is empty.
                OcmdRecords.Parameters.AddWithValue("?", sSchemeCode & "")
                If sTax = "Y" Then
                    strSQL = strSQL & "And Refundbilldetl.Rfc_Taxcode Is Not Null "
                End If

                If topUp = "TC" Then
                    strSQL = strSQL & "And Nvl(Refundbilldetl.Rpc_Scheme,'N') = 'Y' "
                ElseIf topUp = "NI" Then
                    strSQL = strSQL & "And Nvl(Refundbilldetl.Rpc_Scheme,'N') = 'N' "
                End If
                If bShowOnlyCreditPay And (topUp <> "TC") Then
                    strSQL = strSQL & "And Nvl(Refundbilldetl.Rpc_Scheme,'N') = 'Y' "
                End If

                ' Medicine returns use order 9999, so they sort after surgeries and packages.
                ' Their head follows the same sSplit choice as pharmacy sales.
                If sSplit = "N" Then
                    ' Single-head returns take Pc_Code from Ipc_Phcode of the session's hospital,
                    ' with a fixed "MEDICINE RETURN" name plus the pharmacy name. They therefore
                    ' print under their own name rather than the sales head name.
                    strSQL = strSQL & "Union All " & _
                                      "Select '2' BillMode,9999 Pcn_Order, " & _
                                      "  (Select Ipc_Phcode From Ipparam Where Mh_Code = ? " & _
                                      "  ) Pc_Code, " & _
                                      "  'MEDICINE RETURN' " & _
                                      "  || '-' " & _
                                      "  || Pharmacy.Phc_Name Pcc_Desc, "
                    ' HoCode is bound first for this branch because the Pc_Code subquery mark
                    ' comes before the Ip_No and Dmc_Slno marks.
                    OcmdRecords.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))
                    ' Type "6" marks medicine returns in both sSplit forms.
                    strSQL = strSQL & "'6' Type, "
                    If showBatch = True Then
                        strSQL = strSQL & "  Initcap(Meddesc.Itc_Desc)||'[B.No:-'||Trim(Mretdetl.Itc_Batchno)||']'||'[ExpDate:-'||To_Char(Mretdetl.Itd_Expdate,'dd/MM/yyyy')||']' Pdc_Desc, "
                    Else
                        strSQL = strSQL & "  Initcap(Meddesc.Itc_Desc) Pdc_Desc, "
                    End If
                    strSQL = strSQL & "  Null Scheme_Desc,"
                    If showBatch = True Then
                        strSQL = strSQL & "  Initcap(Meddesc.Itc_Desc)||'[B.No:-'||Trim(Mretdetl.Itc_Batchno)||']'||'[ExpDate:-'||To_Char(Mretdetl.Itd_Expdate,'dd/MM/yyyy')||']' Pdc_Descorg, "
                    Else
                        strSQL = strSQL & "  Initcap(Meddesc.Itc_Desc) Pdc_Descorg,"
                    End If
                    ' Quantity, loose and rate follow the same rules as sales, read from the
                    ' return's Mrn_ and Mretdetl columns. Unlike sales, Mrn_Amount is taken as the
                    ' gross, and net is gross minus Mrn_Disamt. For example, 500 returned with
                    ' discount 50 gives net 450. With a scheme co-pay of 45, SchemeYptpay is 405.
                    strSQL = strSQL & "  Null Short_Code, " & _
                                      "  Null Scheme_Cptcode, " & _
                                      "  Null Billperiod, " & _
                                      "  To_Char(Mretdetl.Mrd_Date,'dd/MM/yyyy') Billdate, " & _
                                      "  Nvl(Mrn_Qty,0) Qty, " & _
                                      "  Decode(Nvl(Mrc_Itc_Breakable,'N'),'N',0,Nvl(Mrn_Loose,0)/Decode(Nvl(Mrn_Itn_Breakqty,1),0,1,Nvl(Mrn_Itn_Breakqty,1))) Loose, " & _
                                      "  Nvl(Mrn_Loose,0) Actloose, " & _
                                      "  '' Cpt_Code, " & _
                                      "  Decode(Mretdetl.Itc_Mrptype,'N',Mretdetl.Itn_Mrp,'B',Mretdetl.Itn_Mrp/Mretdetl.Itn_Pack /Mretdetl.Itn_Strip,Mretdetl.Itn_Mrp / Mretdetl.Itn_Strip) Rate, " & _
                                      "  Nvl(Mretdetl.Mrn_Amount,0) Gross, " & _
                                      "  Nvl(Mretdetl.Mrn_Disamt,0) Discount, " & _
                                      "  Nvl(Mretdetl.Mrn_Amount,0)                                 - Nvl(Mretdetl.Mrn_Disamt,0) Netamount, " & _
                                      "  DECODE(nvl(mretdetl.rpc_scheme,'Y'),'Y', " & _
                                      "(nvl(mretdetl.mrn_amount,0) - (nvl(mretdetl.mrn_disamt,0)+nvl(mretdetl.rpn_rtcopayment,0))),0 ) SchemeYptpay, " & _
                                      " Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)),Nvl(Mretdetl.Rpn_Rtcopayment,0)) Ptpay, " & _
                                      "  Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)),0) Noninsurd, " & _
                                      "  Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'Y',Nvl(Mretdetl.Rpn_Rtcopayment,0),0) Copay, " & _
                                      "  Nvl(Mretdetl.Rpc_Scheme,'N') Rpc_Scheme,Mrc_Taxonnet Taxonnet,Nvl(Mretdetl.Txn_Salper,0) Taxper,Mretdetl.Tx_Code Tx_Code,Initcap(Txc_Desc) Txc_Desc,Nvl(Mrn_Tottaxch,0) + Nvl(Mrn_Tottaxcr,0) Tottax ,  Nvl(Mrn_Sgstamt,0) Sgst,Nvl(Mrn_Cgstamt,0) Cgst,"
                    If topUp = "TC" Then
                        strSQL = strSQL & "Nvl(Mrn_Tottaxch,0) Tottaxch,Nvl(Mrn_Tottaxcr,0) Tottaxcr "
                    ElseIf topUp = "OC" Then
                        strSQL = strSQL & "Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Mrn_Tottaxch,0)) Tottaxch,Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Mrn_Tottaxch,0) + Nvl(Mrn_Tottaxcr,0)),Nvl(Mrn_Tottaxcr,0)) Tottaxcr "
                    Else
                        strSQL = strSQL & "Nvl(Mrn_Tottaxch,0) Tottaxch,Nvl(Mrn_Tottaxcr,0) Tottaxcr "
                    End If
                    ' Package and batch columns come from the sold line, while the description
                    ' uses the return's own batch and expiry.
                    strSQL = strSQL & ",Pbilldetl.Pk_Code,Null Mastpkcode, Pbilldetl.ITC_BATCHNO,Pbilldetl.ITD_EXPDATE "
                    ' Returns are matched to the sold line by document number, document type and
                    ' serial. Only "I" returns that are not cancelled, on uncancelled bills and
                    ' for non-package items, are taken.
                    strSQL = strSQL & " From Pbillmast,   Pbilldetl,   Mretdetl,   Pharmacy,   Meddesc,   Tax " & _
                                    "Where Pbillmast.Bmc_Slno          = Mretdetl.Bmc_Slno " & _
                                    "And Pbilldetl.Bmc_Slno            = Mretdetl.Bmc_Slno " & _
                                    "And Pbilldetl.It_Code             = Mretdetl.It_Code " & _
                                    "And Pbilldetl.Itc_Docno           = Mretdetl.Itc_Docno " & _
                                    "And Pbilldetl.Itc_Doctype         = Mretdetl.Itc_Doctype " & _
                                    "And Pbilldetl.Itc_Slno            = Mretdetl.Itc_Slno " & _
                                    "And Pbillmast.Ou_Code             = Pharmacy.Ou_Code(+) " & _
                                    "And Mretdetl.It_Code              = Meddesc.It_Code " & _
                                    "And Mretdetl.Tx_Code              = Tax.Tx_Code(+) " & _
                                    "And Pbillmast.Ip_No               = ? " & _
                                    "And Pbillmast.Dmc_Slno            = ? And Mretdetl.Mrc_Cacr             = 'I' And Nvl(Mretdetl.Mrc_Cancel,'N')  = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Pk_Code,'N') = 'N' "
                    OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
                    OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")

                    If sTax = "Y" Then
                        strSQL = strSQL & "And Mretdetl.Tx_Code Is Not Null "
                    End If
                Else
                    ' Per-outlet returns use the same "1" or sCode plus outlet code as the sales
                    ' above, so returns print under the outlet head of the matching sale.
                    strSQL = strSQL & "Union All " & _
                                      "Select '2' BillMode,9999 Pcn_Order, "
                    If bMedicineHead Then
                        strSQL = strSQL & "'" & sCode & "' || Outlet.Ou_Code Pc_Code, " & _
                                          "  ? " & _
                                          "  || '-' " & _
                                          "  || Outlet.Ouc_Desc Pcc_Desc, " & _
                                          "'6' Type, "
                        ' sCategory is bound before ipNo and dmcSlno because its mark sits in
                        ' Pcc_Desc, ahead of the Where text.
                        OcmdRecords.Parameters.AddWithValue("?", sCategory)
                    Else
                        strSQL = strSQL & "  Decode(Nvl(Itc_Medicine,'N'),'Y','1','" & sCode & "')||Outlet.Ou_Code Pc_Code, " & _
                                          "  Decode(Nvl(Itc_Medicine,'N'),'Y','MEDICINE',?) " & _
                                          "  || '-' " & _
                                          "  || Outlet.Ouc_Desc Pcc_Desc, '6' Type, "
                        OcmdRecords.Parameters.AddWithValue("?", sCategory)
                    End If
                    If showBatch = True Then
                        strSQL = strSQL & "  Initcap(Meddesc.Itc_Desc)||'[B.No:-'||Trim(Mretdetl.Itc_Batchno)||']'||'[ExpDate:-'||To_Char(Mretdetl.Itd_Expdate,'dd/MM/yyyy')||']' Pdc_Desc, "
                    Else
                        strSQL = strSQL & "  Initcap(Meddesc.Itc_Desc) Pdc_Desc, "
                    End If
                    strSQL = strSQL & "  Null Scheme_Desc, "

                    ' This column sits in the Pdc_Descorg position. Because union columns are
                    ' matched by position, its alias does not change the output name.
                    If showBatch = True Then
                        strSQL = strSQL & "  Initcap(Meddesc.Itc_Desc)||'[B.No:-'||Trim(Mretdetl.Itc_Batchno)||']'||'[ExpDate:-'||To_Char(Mretdetl.Itd_Expdate,'dd/MM/yyyy')||']' Pdc_Desc, "
                    Else
                        strSQL = strSQL & "  Initcap(Meddesc.Itc_Desc) Pdc_Desc, "
                    End If
                    strSQL = strSQL & "  Null Short_Code, " & _
                                      "  Null Scheme_Cptcode, " & _
                                      "  Null Billperiod, " & _
                                      "  To_Char(Mretdetl.Mrd_Date,'dd/MM/yyyy') Billdate, " & _
                                      "  Nvl(Mrn_Qty,0) Qty, " & _
                                      "  Decode(Nvl(Mrc_Itc_Breakable,'N'),'N',0,Nvl(Mrn_Loose,0)/Decode(Nvl(Mrn_Itn_Breakqty,1),0,1,Nvl(Mrn_Itn_Breakqty,1))) Loose, " & _
                                      "  Nvl(Mrn_Loose,0) Actloose, " & _
                                      "  '' Cpt_Code, " & _
                                      "  Decode(Mretdetl.Itc_Mrptype,'N',Mretdetl.Itn_Mrp,'B',Mretdetl.Itn_Mrp/Mretdetl.Itn_Pack /Mretdetl.Itn_Strip,Mretdetl.Itn_Mrp / Mretdetl.Itn_Strip) Rate, " & _
                                      "  Nvl(Mretdetl.Mrn_Amount,0) Gross, " & _
                                      "  Nvl(Mretdetl.Mrn_Disamt,0) Discount, " & _
                                      "  Nvl(Mretdetl.Mrn_Amount,0)                                 - Nvl(Mretdetl.Mrn_Disamt,0) Netamount, " & _
                                      "  DECODE(nvl(mretdetl.rpc_scheme,'Y'),'Y', " & _
                                      "(nvl(mretdetl.mrn_amount,0) - (nvl(mretdetl.mrn_disamt,0)+nvl(mretdetl.rpn_rtcopayment,0))),0 ) SchemeYptpay, " & _
                                      " Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)),Nvl(Mretdetl.Rpn_Rtcopayment,0)) Ptpay, " & _
                                      "  Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)),0) Noninsurd, " & _
                                      "  Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'Y',Nvl(Mretdetl.Rpn_Rtcopayment,0),0) Copay, " & _
                                      "  Nvl(Mretdetl.Rpc_Scheme,'N') Rpc_Scheme,Mrc_Taxonnet Taxonnet,Nvl(Mretdetl.Txn_Salper,0) Taxper,Mretdetl.Tx_Code Tx_Code,Initcap(Txc_Desc) Txc_Desc,Nvl(Mrn_Tottaxch,0) + Nvl(Mrn_Tottaxcr,0) Tottax ,  Nvl(Mrn_Sgstamt,0) Sgst,Nvl(Mrn_Cgstamt,0) Cgst,"
                    If topUp = "TC" Then
                        strSQL = strSQL & "Nvl(Mrn_Tottaxch,0) Tottaxch,Nvl(Mrn_Tottaxcr,0) Tottaxcr "
                    ElseIf topUp = "OC" Then
                        strSQL = strSQL & "Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Mrn_Tottaxch,0)) Tottaxch,Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Mrn_Tottaxch,0) + Nvl(Mrn_Tottaxcr,0)),Nvl(Mrn_Tottaxcr,0)) Tottaxcr "
                    Else
                        strSQL = strSQL & "Nvl(Mrn_Tottaxch,0) Tottaxch,Nvl(Mrn_Tottaxcr,0) Tottaxcr "
                    End If
                    strSQL = strSQL & ",Pbilldetl.Pk_Code,Null Mastpkcode , Pbilldetl.ITC_BATCHNO,Pbilldetl.ITD_EXPDATE "
                    ' Apart from Outlet in place of Pharmacy, the joins match the single-head
                    ' return branch, including the keys that tie each return to its sold line.
                    strSQL = strSQL & " From Pbillmast,   Pbilldetl,   Mretdetl,   Outlet,   Meddesc,   Tax " & _
                                    "Where Pbillmast.Bmc_Slno          = Mretdetl.Bmc_Slno " & _
                                    "And Pbilldetl.Bmc_Slno            = Mretdetl.Bmc_Slno " & _
                                    "And Pbilldetl.It_Code             = Mretdetl.It_Code " & _
                                    "And Pbilldetl.Itc_Docno           = Mretdetl.Itc_Docno " & _
                                    "And Pbilldetl.Itc_Doctype         = Mretdetl.Itc_Doctype " & _
                                    "And Pbilldetl.Itc_Slno            = Mretdetl.Itc_Slno " & _
                                    "And Pbillmast.Ou_Code             = Outlet.Ou_Code(+) " & _
                                    "And Mretdetl.It_Code              = Meddesc.It_Code " & _
                                    "And Mretdetl.Tx_Code              = Tax.Tx_Code(+) " & _
                                    "And Pbillmast.Ip_No               = ? " & _
                                    "And Pbillmast.Dmc_Slno            = ? And Mretdetl.Mrc_Cacr             = 'I' And Nvl(Mretdetl.Mrc_Cancel,'N')  = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Pk_Code,'N') = 'N' "
                    OcmdRecords.Parameters.AddWithValue("?", ipNo & "")
                    OcmdRecords.Parameters.AddWithValue("?", dmcSlno & "")

                    If sTax = "Y" Then
                        strSQL = strSQL & "And Mretdetl.Tx_Code Is Not Null "
                    End If
                End If
                ' These coverage filters sit after both return branches because each one names the
                ' return table Mretdetl.
                If topUp = "TC" Then
                    strSQL = strSQL & "And Nvl(Mretdetl.Rpc_Scheme,'N') = 'Y' "
                ElseIf topUp = "NI" Then
                    strSQL = strSQL & "And Nvl(Mretdetl.Rpc_Scheme,'N') = 'N' "
                End If
                If bShowOnlyCreditPay And (topUp <> "TC") Then
                    strSQL = strSQL & "And Nvl(Mretdetl.Rpc_Scheme,'N') = 'Y' "
                End If

            End If
            ' Closes the parenthesis opened by the outer select before the first branch. Every
            ' branch above lies inside it.
            strSQL = strSQL & " ) "
            ' The filter acts on the unioned rows, so a line of any source with zero or null gross
            ' never reaches the bill or the tax summary. Nothing in this query negates refund or
            ' return amounts. BillMode "2" is the only thing that marks them as money coming back.
            strSQL = strSQL & " Where Nvl(Gross,0) > 0 "
            ' Column 1 is BillMode, so charges always come before refunds and returns. sOrderby
            ' "O" sorts by head order, then head name (column 4), then date. Otherwise Type
            ' replaces head order.
            If sTax = "N" Then
                If pkCode <> "" Then
                    ' A package bill groups by type, printed description and date. Surgeries (Type
                    ' "3") are therefore named by their surgery head and get Qty 1, loose counts
                    ' are summed, and Order By 2 sorts by that description.
                    strSQL = strSQL & "Group By Type,Initcap(Decode(Type,'3',Pcc_Desc,Pdc_Desc)), To_Date(Billdate,'dd/MM/yyyy'),Billdate,Qty,Pdc_Descorg "
                    strSQL = strSQL & "Order By Type,2,Orgdate"
                ElseIf sOrderby = "O" Then
                    ' Column 4 is Pcc_Desc, so two heads that share an order, for example two
                    ' categories both at order 5, list apart. Within a head, lines run by date and
                    ' then by plain description.
                    strSQL = strSQL & "Order By 1,Pcn_Order,4,Orgdate,Pdc_Descorg"
                Else
                    ' Here Type replaces head order. With BillMode first, all lines of one type
                    ' list together, grouped by head name and then by date.
                    strSQL = strSQL & "Order By 1,Type,4,Orgdate,Pdc_Descorg"
                End If
            Else
                ' The tax summary yields one row per tax code, rate and on-net flag, sorted by tax
                ' description.
                strSQL = strSQL & "Group By Taxonnet,Taxper,Tx_Code,Txc_Desc Order By Txc_Desc "
            End If
            ' The text is assigned only now. The parameters collected along the way are already in
            ' the order of its marks.
            OcmdRecords.CommandText = strSQL

            ' The reader is closed by Using before Finally disposes the command and connection
            ' that it depends on.
            Using objDataReader As OleDbDataReader = OcmdRecords.ExecuteReader
                ' Load takes the column names from the reader, so the table has the outer select's
                ' columns: the plain, package or tax-summary set, depending on sTax and pkCode.
                oDt.Load(objDataReader)
            End Using

            Return oDt
        Catch ex As Exception
            ' The exception is logged and not rethrown. After Finally runs, the function ends
            ' without a Return, so the caller receives Nothing.
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            ' Disposing the connection closes it. This runs on success and failure alike, once the
            ' table has been loaded or the error logged.
            OcmdRecords.Dispose()
            oConnection.Dispose()

        End Try

    End Function

#End Region

End Class
