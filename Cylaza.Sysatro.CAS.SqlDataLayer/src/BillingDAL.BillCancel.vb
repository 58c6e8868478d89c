' Cancels one bill and unwinds what it touched, all in one transaction. It first reads the bill
' header, and those values decide the later branches. It then marks the bill, its lines and its
' advance links cancelled. Depending on the header, it also cancels a linked advance receipt,
' reverts procedure request quantities and re-runs the customer and patient credit-limit routines.
' It cancels the collection rows, writes an audit row, and for some bills runs a discount check or
' a collected-cash update. Any error rolls everything back.
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class BillingDAL


    ''' <summary>
    ''' Returns the row count of the audit insert as text, for example "1", or Nothing after a
    ''' rollback.
    ''' </summary>
    Public Function Bl_BillCancel(ByVal bmc_slno As String, ByVal usercode As String, _
                                       ByVal remarks As String, ByVal ptno As String, _
                                       Optional ByVal ptprevDiscAmt As Decimal = 0, _
                                       Optional ByVal ptcurrentDiscamt As Decimal = 0, _
                                       Optional ByVal discptno As String = "", Optional ByVal sccode As String = "", _
                                       Optional ByVal insslno As String = "", Optional ByVal billno As String = "", _
                                       Optional ByVal opcreditcoll As String = "") As String

        Dim mySQLTransaction As OleDb.OleDbTransaction
        Dim value As String
        Dim cmdtext As String = ""
        Dim sqlstring As String
        Dim AppSettings As New AppSettings
        Dim mySqlConnection As New OleDb.OleDbConnection
        Dim myOleDbCommand As New OleDb.OleDbCommand
        Dim ObjCommon As New ClassDbFunctions
        Dim bmddate As DateTime

        Try
            mySqlConnection.ConnectionString = AppSettings.GetConnectionString()
            mySqlConnection.Open()
            'begin tran
            myOleDbCommand.Connection = mySqlConnection
            mySQLTransaction = mySqlConnection.BeginTransaction
            myOleDbCommand.Transaction = mySQLTransaction

            Dim dtBmast As New DataTable
            Dim dtarc As New DataTable
            Dim LabArslno As String
            Dim incrlimmt As String
            Dim hospcode As String
            Dim crdays As String
            Dim dasave As String
            Dim ipnocoll As String
            Dim bmncash As Double
            Dim prcancel As String

            ' Doubles single quotes because these values are pasted inside quoted SQL literals.
            ' For example, O'Neil becomes O''Neil, so the quote does not end the literal.
            bmc_slno = Replace(bmc_slno, "'", "''")
            usercode = Replace(usercode, "'", "''")
            ptno = Replace(ptno, "'", "''")
            billno = Replace(billno, "'", "''")
            insslno = Replace(insslno, "'", "''")

            ' These defaults stand when no header row matches. bmddate then keeps Date's default
            ' value, which the audit row records.
            LabArslno = ""
            incrlimmt = ""
            dasave = ""
            hospcode = ""
            prcancel = ""
            crdays = ""
            ipnocoll = ""
            bmncash = 0
            cmdtext = " SELECT nvl(BMC_ARSLNO,'')BMC_ARSLNO,nvl(BMN_ACTCREDIT,'0')BMN_ACTCREDIT,nvl(CU_CODE,'')CU_CODE,NVL(BMN_CREDIT,'0')BMN_CREDIT,  "
            cmdtext &= "NVL(INS_SLNO,'')INS_SLNO, NVL(RPN_PTPAYABLE,'0')RPN_PTPAYABLE,NVL(BMC_CACR,'C')BMC_CACR,BMD_DATE,IP_NO,nvl(bmn_cash,0) bmn_cash  FROM billmast "
            cmdtext += "where   BMC_SLNO= '" + bmc_slno + "' "
            myOleDbCommand.CommandText = cmdtext
            Using dteread As OleDb.OleDbDataReader = myOleDbCommand.ExecuteReader
                dtBmast.Load(dteread)
            End Using

            ' Only the first header row is read, and bmc_slno is expected to identify a single
            ' bill.
            If dtBmast.Rows.Count > 0 Then
                LabArslno = dtBmast.Rows(0).Item("BMC_ARSLNO").ToString
                incrlimmt = dtBmast.Rows(0).Item("BMN_ACTCREDIT").ToString
                crdays = dtBmast.Rows(0).Item("BMN_CREDIT").ToString
                hospcode = dtBmast.Rows(0).Item("CU_CODE").ToString
                ' The header's INS_SLNO replaces the caller's insslno and decides the insurance
                ' branch below.
                insslno = dtBmast.Rows(0).Item("INS_SLNO").ToString
                dasave = dtBmast.Rows(0).Item("RPN_PTPAYABLE").ToString
                prcancel = dtBmast.Rows(0).Item("BMC_CACR").ToString
                bmddate = CDate(dtBmast.Rows(0).Item("BMD_DATE"))
                ipnocoll = dtBmast.Rows(0).Item("IP_NO").ToString
                bmncash = dtBmast.Rows(0).Item("bmn_cash")
            End If


            ' The cancel date comes from the database clock. The remarks are cut to 100 characters
            ' before their quotes are doubled.
            cmdtext = " update BILLMAST "
            cmdtext &= "set BMD_CANDATE = SYSDATE," + "BMC_CANREMARKS = '" + Replace(Left(remarks, 100), "'", "''") + "',BMC_CANCEL='C',BMC_CANUSCODE='" + usercode + "' "
            cmdtext &= "where BMC_SLNO='" + bmc_slno + "' "
            myOleDbCommand.CommandText = cmdtext
            value = myOleDbCommand.ExecuteNonQuery

            cmdtext = " update BILLDETL "
            cmdtext &= "set BMC_CANCEL='C' "
            cmdtext &= "where BMC_SLNO='" + bmc_slno + "' "
            myOleDbCommand.CommandText = cmdtext
            value = myOleDbCommand.ExecuteNonQuery
            ' Advance rows for this bill under module BIL are flagged 'Y' here, while the other
            ' tables use 'C'.
            cmdtext = " UPDATE OPBILLADV SET OAC_CANCEL = 'Y' WHERE OPC_SLNO IN ('" & bmc_slno & "') AND OAC_MODULE = 'BIL'"
            myOleDbCommand.CommandText = cmdtext
            myOleDbCommand.ExecuteNonQuery()

            ' dasave is text compared with a number, so it is converted first. For example, "150"
            ' passes and "0" does not. The advance receipt at BMC_ARSLNO is cancelled only for
            ' BMC_CACR "O" bills.
            If prcancel = "O" And dasave > 0 Then
                Dim ARSLNO As String = ""
                cmdtext = " UPDATE ""OPADVANCE"" SET ""ARC_CANCEL""='C' WHERE ""AR_SLNO"" = '" & LabArslno & "'"
                myOleDbCommand.CommandText = cmdtext
                ARSLNO = myOleDbCommand.ExecuteNonQuery()
            End If

            'Revert Procedure Request Bill
            Dim tprocreqbill As New DataTable
            Dim cntr As Integer
            ' Totals billed and cancelled quantities per request and procedure, so each request
            ' line is corrected once however many bill lines point to it.
            cmdtext = "Select Pr_Slno,Pd_Code,Sum(Nvl(Prn_Billqty,0)) Billed,Sum(Nvl(Prn_Canqty,0)) Cancelled " & _
                      "From Patprocdreqbilldet Where Bmc_Slno = '" & bmc_slno & "' Group By Pr_Slno,Pd_Code"
            myOleDbCommand.CommandText = cmdtext
            Using dtrbillprocq As OleDb.OleDbDataReader = myOleDbCommand.ExecuteReader
                tprocreqbill.Load(dtrbillprocq)
            End Using
            If tprocreqbill.Rows.Count > 0 Then
                For cntr = 0 To tprocreqbill.Rows.Count - 1
                    ' Subtracts this bill's quantities and clears the line's bill link. For
                    ' example, a request with Prn_Billqty 3 from which this bill took 2 is left
                    ' with 1.
                    cmdtext = "Update Patprocdreqdet Set Prn_Billqty = Nvl(Prn_Billqty,0) - " & tprocreqbill.Rows(cntr).Item("Billed") & ",Pac_Mark = '',Bmc_Slno = '',"
                    cmdtext += "Prn_Cancelqty = Nvl(Prn_Cancelqty,0) - " & tprocreqbill.Rows(cntr).Item("Cancelled") & " "
                    cmdtext += "Where Pr_Slno = '" & tprocreqbill.Rows(cntr).Item("Pr_Slno") & "' And Pd_Code = '" & tprocreqbill.Rows(cntr).Item("Pd_Code") & "' "
                    myOleDbCommand.CommandText = cmdtext
                    myOleDbCommand.ExecuteNonQuery()

                    ' Clears the bill link and cancel flag on the request header, so the request
                    ' can be billed again.
                    cmdtext = "Update Patprocdreqmst Set Bmc_Slno = '',Prc_Cancel = ''  "
                    cmdtext += "Where Pr_Slno = '" & tprocreqbill.Rows(cntr).Item("Pr_Slno") & "' "
                    myOleDbCommand.CommandText = cmdtext
                    myOleDbCommand.ExecuteNonQuery()
                Next
            End If


            ' The credit-limit routines run only for BMC_CACR "R" bills or bills carrying an
            ' insurance serial.
            If prcancel = "R" Or insslno <> "" Then
                Dim dsavechk() As String
                Dim dcrchk() As String

                ' For insured bills, the customer comes from the insurer's master row through the
                ' patient insurance record and replaces the header's CU_CODE.
                If insslno <> "" Then
                    cmdtext = " select cu_code from insurancemaster where in_code =(select in_code from patinsurance where ins_slno='" & insslno & "') "
                    myOleDbCommand.CommandText = cmdtext
                    hospcode = myOleDbCommand.ExecuteScalar.ToString.Trim()
                End If

                ' The dates are written with the invariant culture and read back with the same
                ' dd/mm/yyyy mask, so the server's culture cannot swap day and month.
                cmdtext = "Select Fn_Getcustomercrlimit('" & hospcode & "',to_date('" & System.DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & _
                "','dd/mm/yyyy')," & crdays & ",'" & System.Web.HttpContext.Current.Session("HoCode") & "') From Dual"
                myOleDbCommand.CommandText = cmdtext
                ' The function returns comma-separated text. Only a first field of "Y" triggers
                ' the update.
                dsavechk = myOleDbCommand.ExecuteScalar.ToString.Split(",")
                If dsavechk(0) = "Y" Then
                    ' Passes the header's BMN_ACTCREDIT value as the amount argument to the
                    ' customer update.
                    cmdtext = "Begin Proc_Customercrlimit_Upd('" & hospcode & "',to_date('" & System.DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & _
                   "','dd/mm/yyyy'),0," & incrlimmt & ",'" & System.Web.HttpContext.Current.Session("HoCode") & "',2);End;"
                    myOleDbCommand.CommandText = cmdtext
                    myOleDbCommand.ExecuteNonQuery()
                End If
                ' The patient's daily limit is checked only when a patient number was supplied.
                If Trim(ptno) <> "" Then
                    cmdtext = "Select Fn_Getptdailycrlimit('" & ptno & "','" & hospcode & "',to_date('" & System.DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & _
                    "','dd/mm/yyyy')," & crdays & ",'" & System.Web.HttpContext.Current.Session("HoCode") & "',0) From Dual"
                    myOleDbCommand.CommandText = cmdtext
                    dcrchk = myOleDbCommand.ExecuteScalar.ToString.Split(",")
                    If dcrchk(0) = "Y" Then
                        cmdtext = "Begin Proc_Ptdailycrlimit_Upd('" & ptno & "','" & hospcode & "',to_date('" & System.DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & _
                   "','dd/mm/yyyy'),0," & crdays & ",1,'" & System.Web.HttpContext.Current.Session("HoCode") & "');End;"
                        myOleDbCommand.CommandText = cmdtext
                        myOleDbCommand.ExecuteNonQuery()
                    End If
                End If
            End If

            ' Flags the collection lines that point to this bill.
            cmdtext = "update recpcollectiondetl set rcc_cancel = 'C' where modules = 'BIL' "
            cmdtext &= "and moduleslno in ('" & bmc_slno & "')"
            myOleDbCommand.CommandText = cmdtext
            myOleDbCommand.ExecuteNonQuery()

            ' A collection header is cancelled whenever any of its lines names this bill, even if
            ' it also covers other bills.
            cmdtext = "update recpcollectionmast set rcc_cancel = 'C' where rcc_slno in "
            cmdtext &= "(select rcc_slno from recpcollectiondetl where modules = 'BIL' "
            cmdtext &= "and moduleslno in ('" & bmc_slno & "'))"
            myOleDbCommand.CommandText = cmdtext
            myOleDbCommand.ExecuteNonQuery()

            cmdtext = " INSERT INTO APPLOG ( "
            cmdtext += "   APC_MODULE, APD_DATE,  " '2
            cmdtext += "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  " '3
            cmdtext += "   APC_BEFORE, APC_ACTION, APC_AFTER,  " '3
            cmdtext += "   PT_NO, US_CODE, APC_REASON,  " ' 3
            cmdtext += "   DA_CODE)  "
            cmdtext += "VALUES ("
            cmdtext += " 'BL', "
            cmdtext += " SYSDATE , "
            cmdtext += " '" & billno & "', "
            ' bmddate is formatted with a 12-hour pattern and AM/PM marker, and it is parsed with
            ' the matching hh12 mask.
            cmdtext += "to_date( '" & ObjCommon.GetDateString(bmddate, "dd/MM/yyyy hh:mm:ss tt") & "','dd/mm/yyyy hh12:mi:ss AM'),"
            cmdtext += " 'LAB BILLING', "
            cmdtext += " '', "
            cmdtext += " 'C', "
            cmdtext += " 'CANCEL BILLING " & ptno & "', "
            cmdtext += " '" & ptno & "', "
            cmdtext += " '" & usercode & "' , "
            ' Only the first 50 characters of the remarks are kept here, against 100 on the bill
            ' header.
            cmdtext += " '" & Replace(Left(remarks, 50), "'", "''") & "', "
            cmdtext += " ' ') "
            myOleDbCommand.CommandText = cmdtext
            ' Overwrites the earlier counts, so the method's result reflects only this audit
            ' insert.
            value = myOleDbCommand.ExecuteNonQuery()

            ' The discount check runs for scheme bills without insurance. The caller's discptno is
            ' replaced either way.
            If Trim(sccode) <> "" And Trim(insslno) = "" Then
                discptno = ptno
            Else
                discptno = ""
            End If

            If discptno <> "" Then
                cmdtext = " declare"
                cmdtext &= "  result number;"
                cmdtext &= "  begin"
                ' The amounts use the invariant culture so the decimal separator is a dot.
                ' DISC_CHECK's result is kept only inside the block.
                cmdtext &= "  result := DISC_CHECK('" & discptno & "'," & ptprevDiscAmt.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & ptcurrentDiscamt.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",to_date('" & System.DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'));"
                cmdtext &= "  end;"
                myOleDbCommand.CommandText = cmdtext
                sqlstring = myOleDbCommand.ExecuteNonQuery
            End If

            ' Runs only for cash ("C") bills that carry an IP_NO, passing the bill's cash amount
            ' with 'R'.
            If ipnocoll <> "" And prcancel = "C" Then
                cmdtext = "begin proc_collcash_upd('" & ipnocoll & "'," + CStr(Val(bmncash)) + ",'R',0); End;"
                myOleDbCommand.CommandText = cmdtext
                myOleDbCommand.ExecuteNonQuery()
            End If

            mySQLTransaction.Commit()
            mySqlConnection.Close()

            Return value
        Catch ex As Exception
            ' VB leaves the unassigned transaction as Nothing when the connection fails to open,
            ' so this check avoids rolling back a transaction that never began.
            If mySQLTransaction IsNot Nothing Then mySQLTransaction.Rollback()
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + _
                                           " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + _
                                           System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myOleDbCommand.Dispose()
            mySqlConnection.Dispose()
        End Try
    End Function


End Class
