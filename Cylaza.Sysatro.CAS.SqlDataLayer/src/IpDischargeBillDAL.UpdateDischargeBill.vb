' Updates an existing inpatient discharge bill and every row tied to it inside one OleDb
' transaction, then returns the bill's serial number. It first reads the bill's stored payment
' mode and amount to build a "before" text. It then rewrites the master row and resets the
' admission's processing columns. Detail, room-rent and advance rows are rebuilt by
' delete-then-insert, while room rows are updated in place and the admission's surgeries, bills,
' visits and services are linked to the bill. An "after" text goes into APPLOG, the DBED block-log
' entry is removed and the transaction commits; any exception rolls back, is logged to file and is
' rethrown wrapped.
Option Explicit On
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Collections.Generic
Imports System.Data.OracleClient
Imports System.IO
Imports System.Web

Partial Public Class IpDischargeBillDAL
    'ADDED ON 03JULY2014 - UPDATE
    Public Function UpdateDischargeBill(ByVal objdisbill As DischargebillDto, ByVal _RmListBilling As List(Of RoomRentdetlDto), ByVal _disRmListBilling As List(Of RoomRentdetlDto), ByVal reason As String, ByVal daCode As String, Optional ByVal unSettled As String = "") As String
        ' AppSettings provides both the connection string opened below and the SaveTextToFile
        ' logger used in the Catch block.
        Dim appSett As New AppSettings
        ' tquery is reused for every SQL statement in turn, and oldtotamt and olddoctor are reused
        ' for both the before values and the after values of the audit texts.
        Dim tquery, oldtotamt, olddoctor, newtotamt, oldtotamtdiffusercode, newtotamtdiffusercode As String
        Dim applogexists As Boolean
        applogexists = False
        Dim chkdt As DataTable
        'Added on 29Aug2012
        Dim db As New ClassDbFunctions
        Dim ocnn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        ' sqlTrans stays Nothing until BeginTransaction succeeds, which is why the Catch block
        ' tests it before calling Rollback when opening the connection fails.
        Dim sqlTrans As OleDbTransaction
        tquery = ""
        chkdt = New DataTable()
        Try
            ' Every statement below runs on this one command bound to sqlTrans, so all the
            ' deletes, inserts and updates commit together or roll back together.
            ocnn.ConnectionString = appSett.GetConnectionString
            ocnn.Open()
            ocmd.Connection = ocnn
            sqlTrans = ocnn.BeginTransaction
            ocmd.Transaction = sqlTrans
            ' Nvl turns null amounts into 0, so the before text shows "0" rather than an empty
            ' amount when a column was never filled.
            tquery = "Select Dmc_Cacr,Nvl(Dmn_Finalcredit,0) Credit,Nvl(Dmn_Finalptpayable,0) Ptpay,Nvl(Dmn_Netamt,0) Net,Customer.Cuc_Name "
            tquery = tquery + " From Disbillmast,Customer "
            ' The Oracle (+) outer join keeps the bill row even when it has no customer, in which
            ' case Cuc_Name comes back empty.
            tquery = tquery + " Where Disbillmast.Cu_Code = Customer.Cu_Code(+) And Dmc_Slno = '" + Replace(CStr(objdisbill.DMC_SLNO), "'", "''") + "'"
            ocmd.CommandText = tquery
            Using dr As OleDbDataReader = ocmd.ExecuteReader
                chkdt.Load(dr)
            End Using
            ' Only the first returned row is read; when no bill matches the serial, none of the
            ' before variables get a value.
            If chkdt.Rows.Count > 0 Then
                ' The stored mode picks the amount: R uses final credit plus the customer name, C
                ' uses final patient payable, and M and U use the net amount. For example, mode R
                ' with credit 1500 and customer ABC gives "CREDIT ABC 1500".
                If chkdt.Rows(0)("Dmc_Cacr").ToString = "R" Then
                    oldtotamt = chkdt.Rows(0)("Credit").ToString
                    olddoctor = chkdt.Rows(0)("Cuc_Name").ToString
                    oldtotamtdiffusercode = "CREDIT " + olddoctor + " " + oldtotamt
                ElseIf chkdt.Rows(0)("Dmc_Cacr").ToString = "C" Then
                    oldtotamt = chkdt.Rows(0)("Ptpay").ToString
                    ' The two spaces after the label are part of the text and match the after text
                    ' built later, so before and after entries in APPLOG line up.
                    oldtotamtdiffusercode = "CASH  " + oldtotamt
                ElseIf chkdt.Rows(0)("Dmc_Cacr").ToString = "M" Then
                    oldtotamt = chkdt.Rows(0)("Net").ToString
                    oldtotamtdiffusercode = "COMPLIMENT  " + oldtotamt
                ElseIf chkdt.Rows(0)("Dmc_Cacr").ToString = "U" Then
                    oldtotamt = chkdt.Rows(0)("Net").ToString
                    oldtotamtdiffusercode = "UNSETTLED  " + oldtotamt

                End If
            End If
            '---------
            'Change histroy
            'Updating DISCHARGEBILLMAST Table
            tquery = "UPDATE ""DISBILLMAST"" Set "
            tquery = tquery + "DMC_CACR = '" + objdisbill.DMC_CACR + "',  "
            ' An empty CU_CODE is written as SQL NULL instead of an empty quoted string; any other
            ' code is quoted.
            tquery = tquery + "CU_CODE  = " & IIf(objdisbill.CU_CODE = "", "NULL", "'" + objdisbill.CU_CODE + "'") & " ,  "
            tquery = tquery + "DMC_DESC ='" + objdisbill.DMC_DESC.Replace("'", "''") + "',  "
            tquery = tquery + "DMN_TMPADV ='" + CStr(objdisbill.DMN_TMPADV) + "',  "
            tquery = tquery + "DMN_ROOM = '" + CStr(objdisbill.DMN_ROOM) + "',  "
            tquery = tquery + "DMN_SERVICE  = '" + CStr(objdisbill.DMN_SERVICE) + "',  "
            tquery = tquery + "DO_CODE  = '" + CStr(objdisbill.DO_CODE) + "',  "
            tquery = tquery + "DMN_SURGERY  = '" + CStr(objdisbill.DMN_SURGERY) + "',  "
            tquery = tquery + "DMN_NURSING  = '" + CStr(objdisbill.DMN_NURSING) + "',  "
            tquery = tquery + "DMN_DISCOUNT  = '" + CStr(objdisbill.DMN_DISCOUNT) + "',  "
            tquery = tquery + "DMN_ADVANCE  = '" + CStr(objdisbill.DMN_ADVANCE) + "',  "
            tquery = tquery + "DMC_PATIENT  = '" + CStr(objdisbill.DMC_PATIENT) + "',  "
            tquery = tquery + "RS_CODE  =  '" + CStr(objdisbill.RS_CODE) + "',  "
            tquery = tquery + "DMN_GROSS  =  '" + CStr(objdisbill.DMN_GROSS) + "',  "
            tquery = tquery + "DMN_NETAMT  = '" + CStr(objdisbill.DMN_NETAMT) + "',  "
            tquery = tquery + "DMN_VISIT  = '" + CStr(objdisbill.DMN_VISIT) + "',  "
            tquery = tquery + "DMN_OTHER  = '" + CStr(objdisbill.DMN_OTHER) + "',  "
            tquery = tquery + "DMC_PRINT  = '" + CStr(objdisbill.DMC_PRINT) + "',  "
            tquery = tquery + "DMN_PART  = '" + CStr(objdisbill.DMN_PART) + "',  "
            tquery = tquery + "DMN_RECVD  = '" + CStr(objdisbill.DMN_RECVD) + "',  "
            ' The date is formatted with the invariant culture in 12-hour form with an AM/PM
            ' marker, and the Oracle mask reads it back the same way. For example, a time of
            ' 14:05:09 is sent as "02:05:09 PM" and stored as 14:05:09.
            tquery = tquery + "DMD_FROM  = to_date('" & objdisbill.DMD_FROM.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),  "
            tquery = tquery + "DMD_UPTO  = to_date('" & objdisbill.DMD_UPTO.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),  "
            tquery = tquery + "DMC_TYPE  = '" + CStr(objdisbill.DMC_TYPE) + "',  "
            tquery = tquery + "DMC_NAME  = '" + Replace(CStr(objdisbill.DMC_NAME), "'", "''") + "',  "
            tquery = tquery + "DMC_ADDRESS  = '" + Replace(CStr(objdisbill.DMC_ADDRESS), "'", "''") + "',  "
            tquery = tquery + "DMC_WESTBILL  = '" + CStr(objdisbill.DMC_WESTBILL) + "',  "
            tquery = tquery + "DMC_DISDETLS  = '" + CStr(objdisbill.DMC_DISDETLS) + "',  "
            tquery = tquery + "CN_CODE  = '" + CStr(objdisbill.CN_CODE) + "',  "
            tquery = tquery + "DMN_PTPAYABLE  = '" + CStr(objdisbill.DMN_PTPAYABLE) + "',  "
            tquery = tquery + "DMN_CREDIT  = '" + CStr(objdisbill.DMN_CREDIT) + "',  "
            tquery = tquery + "RPN_TOTCOPAYMENT  = '" + CStr(objdisbill.RPN_TOTCOPAYMENT) + "',  "
            tquery = tquery + "DMN_ADVANCECR  =  '" + CStr(objdisbill.DMN_ADVANCECR) + "',  "
            tquery = tquery + "DMN_ADVANCECH  = '" + CStr(objdisbill.DMN_ADVANCECH) + "',  "
            tquery = tquery + "DMC_INSCLAIM  = '" + CStr(objdisbill.DMC_INSCLAIM) + "',  "
            tquery = tquery + "DMC_EMPCODE  = '" + CStr(objdisbill.DMC_EMPCODE) + "',  "
            tquery = tquery + "DMN_SERVICETAX  = '" + CStr(objdisbill.DMN_SERVICETAX) + "',  "
            tquery = tquery + "DMN_SERVICETAXPER  = '" + CStr(objdisbill.DMN_SERVICETAXPER) + "',  "
            tquery = tquery + "DMN_EDCESSTAXPER  = '" + CStr(objdisbill.DMN_EDCESSTAXPER) + "',  "
            tquery = tquery + "DMN_SHEDCESSTAXPER  = '" + CStr(objdisbill.DMN_SHEDCESSTAXPER) + "',  "
            tquery = tquery + "DMN_EDCESSTAX  = '" + CStr(objdisbill.DMN_EDCESSTAX) + "',  "
            tquery = tquery + "DMN_SHEDCESSTAX  = '" + CStr(objdisbill.DMN_SHEDCESSTAX) + "',  "
            tquery = tquery + "DMN_SERVICEAPPAMT  = '" + CStr(objdisbill.DMN_SERVICEAPPAMT) + "',  "
            tquery = tquery + "DMC_DACODE  = '" + objdisbill.DMC_DACODE + "',  "
            tquery = tquery + "DMN_FINALPTPAYABLE  = '" + CStr(objdisbill.DMN_FINALPTPAYABLE) + "',  "
            tquery = tquery + "DMN_SALESTAXCH  = '" + CStr(objdisbill.DMN_SALESTAXCH) + "',  "
            tquery = tquery + "DMN_SALESTAXCR  = '" + CStr(objdisbill.DMN_SALESTAXCR) + "',  "
            tquery = tquery + "DMN_CESSCH  = '" + CStr(objdisbill.DMN_CESSCH) + "',  "
            tquery = tquery + "DMN_CESSCR  = '" + CStr(objdisbill.DMN_CESSCR) + "',  "
            tquery = tquery + "PK_CODE  = '" + CStr(objdisbill.PK_CODE) + "',  "
            tquery = tquery + "DMN_PACKAGEAMT  = '" + CStr(objdisbill.DMN_PACKAGEAMT) + "',  "
            tquery = tquery + "DMN_PACKAGEADJAMT  = '" + CStr(objdisbill.DMN_PACKAGEADJAMT) + "',  "
            tquery = tquery + "DMN_FINALCREDIT  = '" + CStr(objdisbill.DMN_FINALCREDIT) + "',  "
            tquery = tquery + "DMC_COPAYDED_SPLIT  = '" + CStr(objdisbill.DMC_COPAYDED_SPLIT) + "',  "
            tquery = tquery + "DMC_COPAYDED_INSSLNO  = '" + CStr(objdisbill.DMC_COPAYDED_INSSLNO) + "',  "
            tquery = tquery + "DMN_COPAYDED_CREDIT  = '" + CStr(objdisbill.DMN_COPAYDED_CREDIT) + "',  "
            tquery = tquery + "DMC_COPAYDED_CUCODE  = '" + CStr(objdisbill.DMC_COPAYDED_CUCODE) + "',  "
            tquery = tquery + "DMC_CRCODE  = '" + CStr(objdisbill.DMC_CRCODE) + "',  "
            tquery = tquery + "DMN_EXRATE  = '" + CStr(objdisbill.DMN_EXRATE) + "',  "
            tquery = tquery + "MH_CODE  = '" + CStr(objdisbill.MH_CODE) + "',  "
            tquery = tquery + "DMC_ADMITTYPCODE  = '" + CStr(objdisbill.DMC_ADMITTYPCODE) + "',  "
            tquery = tquery + "DMC_ADMITTYPE  = '" + CStr(objdisbill.DMC_ADMITTYPE) + "',  "
            tquery = tquery + "DMN_FINALSALESTAXCR  = '" + CStr(objdisbill.DMN_FINALSALESTAXCR) + "',  "
            tquery = tquery + "DMN_FINALCESSCR  = '" + CStr(objdisbill.DMN_FINALCESSCR) + "',  "
            tquery = tquery + "DMC_INHOUSE = '" + CStr(objdisbill.DMC_INHOUSE) + "',  "
            ' Sysdate takes the edit time from the database server's clock, not from the web
            ' server's clock.
            tquery = tquery + "DMD_EDDATE = Sysdate, "
            'Added on 11Nov2011 Begin'
            tquery = tquery + "DMN_TAXSPLIT1 = '" + CStr(objdisbill.DMN_TAXSPLIT1) + "',"
            tquery = tquery + "DMN_TAXSPLIT2 = '" + CStr(objdisbill.DMN_TAXSPLIT2) + "',"
            tquery = tquery + "DMN_TAXSPLIT1CH = '" + CStr(objdisbill.DMN_TAXSPLIT1CH) + "',"
            tquery = tquery + "DMN_TAXSPLIT2CH = '" + CStr(objdisbill.DMN_TAXSPLIT2CH) + "',"
            tquery = tquery + "DMN_TAXSPLIT1CR = '" + CStr(objdisbill.DMN_TAXSPLIT1CR) + "',"
            tquery = tquery + "DMN_TAXSPLIT2CR = '" + CStr(objdisbill.DMN_TAXSPLIT2CR) + "', "
            'Added on 11Nov2011 End'
            '------------16SEP2013
            tquery = tquery + "DMC_DETMODIFIED = 'N', "
            '--------------
            'Added on 08Sep2012
            tquery = tquery + "Dmc_Edituscode = '" & HttpContext.Current.Session("UserCode") & "' "
            'End Added

            tquery = tquery + "Where DMC_SLNO = '" + Replace(CStr(objdisbill.DMC_SLNO), "'", "''") + "'"
            ocmd.CommandText = tquery
            ocmd.ExecuteNonQuery()
            'End Update
            'Change history

            tquery = " UPDATE ipadmiss SET IPC_INSPPROVALCODE = '" & Replace(CStr(objdisbill.IPC_INSPPROVALCODE), "'", "''") & "', "
            tquery = tquery + "ipc_eccode_end  = '" & Replace(CStr(objdisbill.EC_CODE), "'", "''") & "',Ipc_Disbillprocess_Uscode = NULL,"
            tquery = tquery + "Ipc_Disbillpros_Usrterminal = NULL,Ipc_Disbillpros_Osuser = NULL, "
            tquery = tquery + "Ipc_Orasid = NULL,Ipc_Oraserial = NULL,"
            tquery = tquery + "Ipd_Processeddate = NULL,IPC_CURSTATUS='DBC' WHERE ip_no = '" & Replace(CStr(objdisbill.IP_NO), "'", "''") & "'"
            ocmd.CommandText = tquery
            ocmd.ExecuteNonQuery()


            'Added on 28Jun2012
            If objdisbill.DMC_CACR = "R" Then
                oldtotamt = objdisbill.DMN_FINALCREDIT
                ' The DTO carries only the customer code, so the name is read from CUSTOMER to
                ' match the before text, which got the name from the join.
                If objdisbill.CU_CODE <> "" Then
                    tquery = "SELECT CUC_NAME FROM CUSTOMER  WHERE CU_CODE =  '" + CStr(objdisbill.CU_CODE) + "'  "
                    ocmd.CommandText = tquery
                    ' ExecuteScalar returns Nothing when no customer row matches, and
                    ' CStr(Nothing) gives an empty string, leaving two spaces between CREDIT and
                    ' the amount.
                    olddoctor = CStr(ocmd.ExecuteScalar())
                Else
                    olddoctor = ""
                End If
                newtotamtdiffusercode = "CREDIT " + olddoctor + " " + oldtotamt
            ElseIf objdisbill.DMC_CACR = "C" Then
                oldtotamt = objdisbill.DMN_FINALPTPAYABLE
                newtotamtdiffusercode = "CASH  " + oldtotamt
            ElseIf objdisbill.DMC_CACR = "M" Then
                oldtotamt = objdisbill.DMN_NETAMT
                newtotamtdiffusercode = "COMPLIMENT  " + oldtotamt
            ElseIf objdisbill.DMC_CACR = "U" Then
                oldtotamt = objdisbill.DMN_NETAMT
                newtotamtdiffusercode = "UNSETTLED  " + oldtotamt

            End If

            ' Deleting the detail and room-rent detail rows before inserting makes the DTO lists
            ' fully replace what was stored. Reversing the order would delete the rows just
            ' inserted.
            tquery = "DELETE DISBILLDETL WHERE DMC_SLNO = '" + Replace(CStr(objdisbill.DMC_SLNO), "'", "''") + "'"
            ocmd.CommandText = tquery
            ocmd.ExecuteNonQuery()
            tquery = "DELETE DISRMRENTDETL WHERE DMC_SLNO = '" + Replace(CStr(objdisbill.DMC_SLNO), "'", "''") + "'"
            ocmd.CommandText = tquery
            ocmd.ExecuteNonQuery()
            ' One DISBILLDETL row is inserted per entry in disbilldetlist. The serial, DM_NO and
            ' date come from the master DTO, so every line shares the bill's values for them.
            For Each p As DischargebilldetlDto In objdisbill.disbilldetlist
                'Inserting DISCHARGEBILLDETL

                tquery = " INSERT INTO ""DISBILLDETL"" (""DMC_SLNO"", "
                tquery = tquery + "                           ""PC_CODE"", "
                tquery = tquery + "                           ""DM_NO"", "
                tquery = tquery + "                           ""DSN_DSPER"", "
                tquery = tquery + "                           ""DSN_DISCOUNT"", "
                tquery = tquery + "                           ""DMD_DATE"", "
                tquery = tquery + "                           ""DMC_CACR"", "
                tquery = tquery + "                           ""DSN_SERVICE"", "
                tquery = tquery + "                           ""DSN_ROOM"", "
                tquery = tquery + "                           ""DSN_SURGERY"", "
                tquery = tquery + "                           ""DSN_NURSING"", "
                tquery = tquery + "                           ""DSC_CANCEL"", "
                tquery = tquery + "                           ""DSC_PATIENT"", "
                tquery = tquery + "                           ""DSN_VISIT"", "
                tquery = tquery + "                           ""DSC_DESC"", "
                tquery = tquery + "                           ""DSN_OTHER"", "
                tquery = tquery + "                           ""DSN_NOTINSURED"", "
                tquery = tquery + "                           ""RPN_COPAYMENT"", "
                tquery = tquery + "                           ""DSN_PTPAYABLE"", "
                tquery = tquery + "                           ""DSN_RETGROSS"", "
                tquery = tquery + "                           ""DSN_RETDIS"", "
                tquery = tquery + "                           ""DSN_SERVICEAPPAMT"", "
                tquery = tquery + "                           ""DSN_NONINSSALETAX"", "
                tquery = tquery + "                           ""DSN_NONINSCESS"", "
                tquery = tquery + "                           ""DSN_INSSALETAX"", "
                tquery = tquery + "                           ""DSN_INSCESS"", "
                tquery = tquery + "                           ""DSN_PACKAGEAMT"", "
                tquery = tquery + "                           ""DSN_PACKAGEADJAMT"", "
                tquery = tquery + "                           ""DSC_MHCODE"","
                tquery = tquery + "                           ""DSN_TOTTAX"","
                tquery = tquery + "                           ""DSN_COPAYTAXCH"","
                tquery = tquery + "                           ""DSN_TAXSPLIT1CH"", "
                tquery = tquery + "                           ""DSN_TAXSPLIT2CH"", "
                tquery = tquery + "                           ""DSN_TAXSPLIT1CR"", "
                tquery = tquery + "                           ""DSN_TAXSPLIT2CR"","
                tquery = tquery + "                           ""PK_CODE"", "
                tquery = tquery + "                           ""DSC_PKSTATUS"" "
                tquery = tquery + ") "

                tquery = tquery + "     VALUES ('" + Replace(CStr(objdisbill.DMC_SLNO), "'", "''") + "', "
                tquery = tquery + "             '" + CStr(p.PC_CODE) + "', "
                tquery = tquery + "             '" + CStr(objdisbill.DM_NO) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_DSPER) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_DISCOUNT) + "', "
                ' Every detail line gets the master bill date, in the same 12-hour invariant
                ' format and Oracle mask as the master dates.
                tquery = tquery + "             to_date('" & objdisbill.DMD_DATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),"
                tquery = tquery + "             '" + CStr(p.DMC_CACR) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_SERVICE) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_ROOM) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_SURGERY) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_NURSING) + "', "
                tquery = tquery + "             '" + CStr(p.DSC_CANCEL) + "', "
                tquery = tquery + "             '" + CStr(p.DSC_PATIENT) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_VISIT) + "', "
                ' The line description is free text, so its single quotes are doubled to keep the
                ' SQL literal closed.
                tquery = tquery + "             '" + CStr(p.DSC_DESC.Replace("'", "''")) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_OTHER) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_NOTINSURED) + "', "
                tquery = tquery + "             '" + CStr(p.RPN_COPAYMENT) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_PTPAYABLE) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_RETGROSS) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_RETDIS) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_SERVICEAPPAMT) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_NONINSSALETAX) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_NONINSCESS) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_INSSALETAX) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_INSCESS) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_PACKAGEAMT) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_PACKAGEADJAMT) + "', "
                tquery = tquery + "             '" + CStr(p.DSC_MHCODE) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_TOTTAX) + "', "
                tquery = tquery + "             '" + CStr(p.DSN_COPAYTAXCH) + "',"
                tquery = tquery + "             '" + CStr(p.DSN_TAXSPLIT1CH) + "',"
                tquery = tquery + "             '" + CStr(p.DSN_TAXSPLIT2CH) + "',"
                tquery = tquery + "             '" + CStr(p.DSN_TAXSPLIT1CR) + "',"
                tquery = tquery + "             '" + CStr(p.DSN_TAXSPLIT2CR) + "',"
                tquery = tquery + "             '" + CStr(p.PK_CODE) + "',"
                tquery = tquery + "             '" + CStr(p.PK_STATUS) + "')"
                ocmd.CommandText = tquery
                ocmd.ExecuteNonQuery()
            Next
            'End Inserting DISCHARGEBILLDETL
            Dim j As Integer
            j = 0
            ' Unlike the detail tables, Disroomdetl rows are not deleted. Each entry updates rent
            ' and days on the row matching this bill and its Drn_Slno, so rows absent from the
            ' list keep their stored values.
            For Each q As RoomRentdetlDto In _RmListBilling
                j += 1
                With q
                    'Updating Disroomdetl
                    tquery = "Update Disroomdetl Set DRN_RENT = '" & Trim(.rent) & "',DRN_DAYS = '" & .drndays & "' Where Dmc_Slno = '" + Replace(CStr(objdisbill.DMC_SLNO), "'", "''") + "' And Drn_Slno = '" + CStr(q.drslno) + "'"
                    ocmd.CommandText = tquery
                    ocmd.ExecuteNonQuery()
                    'End Updating Disroomdetl
                End With
            Next
            'Inserting DISRMRENTDETL
            For Each q As RoomRentdetlDto In _disRmListBilling
                With q
                    tquery = "INSERT INTO DISRMRENTDETL( "
                    tquery = tquery + " RMC_RENTSHARETYPE, "
                    tquery = tquery + "   RPC_SCHEME, "
                    tquery = tquery + " RMC_OCCUPBY, "
                    tquery = tquery + " RM_SLNO, "
                    tquery = tquery + " IP_NO, "
                    tquery = tquery + " DMC_SLNO, "
                    tquery = tquery + "  RDC_MHCODE, "
                    tquery = tquery + " DC_CODE, "
                    tquery = tquery + " RT_CODE, "
                    tquery = tquery + "  PC_CODE, "
                    tquery = tquery + "  BD_CODE, "
                    tquery = tquery + "  RDN_COPAYAMT, "
                    tquery = tquery + "  RDN_HOSAMOUNT, "
                    tquery = tquery + "   RDN_REFNETAMT, "
                    tquery = tquery + "  RDN_DISAMT, "
                    tquery = tquery + "  RDN_AMOUNT, "
                    tquery = tquery + "  RDN_DOCSHPER, "
                    tquery = tquery + " RDN_DISPER, "
                    tquery = tquery + "  RDN_DAYS, "
                    tquery = tquery + "   RDN_COPER, "
                    tquery = tquery + "    RDC_REMARKS, "
                    tquery = tquery + "   RDC_MODIFIER, "
                    tquery = tquery + "   RDC_ACTIVITYID, "
                    tquery = tquery + "  RDC_CPTCODE, "
                    tquery = tquery + "  Rdc_Taxcode,"
                    tquery = tquery + "  Rdn_Taxper,"
                    tquery = tquery + "  Rdn_Tottax,"
                    tquery = tquery + "  Rdn_Tottaxch,"
                    tquery = tquery + "  Rdn_Tottaxcr,"
                    tquery = tquery + "  Rdn_Taxsplitper,"
                    tquery = tquery + "  Rdn_Taxsplit1,"
                    tquery = tquery + "  Rdn_Taxsplit2,"
                    tquery = tquery + "  Rdn_Taxsplit1ch,"
                    tquery = tquery + "  Rdn_Taxsplit2ch,"
                    tquery = tquery + "  Rdn_Taxsplit1cr,"
                    tquery = tquery + "  Rdn_Taxsplit2cr)"
                    tquery = tquery + " VALUES ('" & .rentsharetype & "','" & Trim(.rpcscheme) & "', "
                    ' Text fields such as occupant, room, admission and code values have their
                    ' quotes doubled; the amount, percentage and day values are concatenated as
                    ' given.
                    tquery = tquery + "    '" & Replace(Trim(.rmcoccupby), "'", "''") & "', '" & Replace(Trim(.rmslno), "'", "''") & "','" & Replace(Trim(.ipno), "'", "''") & "','" & Replace(CStr(objdisbill.DMC_SLNO), "'", "''") & "','" & Replace(CStr(.mhcode), "'", "''") & "','" & Replace(CStr(.dccode), "'", "''") & "', '"
                    tquery = tquery + Replace(CStr(.rtcode), "'", "''") & "','" & Replace(CStr(.pccode), "'", "''") & "','" & Replace(CStr(.bdcode), "'", "''") & "','" & .copayamt & "', '"
                    tquery = tquery + .hospitalamt & "','" & .rdnrefnetamt & "','" & .disamt & "','" & .rdnamount & "','" & .docshperc & "', '"
                    tquery = tquery + .discountperc & "','" & .days & "','" & .coperc & "','" & Replace(.remarks, "'", "''") & "', '"
                    tquery = tquery + Replace(CStr(.modifier), "'", "''") & "','" & Replace(CStr(.actvityid), "'", "''") & "','" & Replace(CStr(.cptcode), "'", "''") & "','" & Replace(CStr(.Taxcode), "'", "''") & "','" & .Taxper & "', "
                    tquery = tquery + "'" & .Tottax & "','" & .Tottaxch & "','" & .Tottaxcr & "','" & .Taxsplitper & "','" & .Taxsplit1 & "', "
                    tquery = tquery + "'" & .Taxsplit2 & "','" & .Taxsplit1ch & "','" & .Taxsplit2ch & "','" & .Taxsplit1cr & "', "
                    tquery = tquery + "'" & .Taxsplit2cr & "')"
                    ocmd.CommandText = tquery
                    ocmd.ExecuteNonQuery()
                End With
            Next
            'Added on 25Mar2011 Begin
            tquery = "Delete From Opbilladv Where Opc_Slno = '" & Replace(CStr(objdisbill.DMC_SLNO), "'", "''") & "' "
            tquery = tquery + "And Oac_Module = 'IPC' "
            ocmd.CommandText = tquery
            ocmd.ExecuteNonQuery()
            For Each p As DisbillAdvanceDto In objdisbill.disbillAdvance
                With p
                    tquery = "Insert Into Opbilladv(Opc_Slno,Ar_Slno,Oac_Amount,Oac_Cancel,Oac_Mhcode,Oac_Module)"
                    tquery = tquery + " Values('" & Replace(CStr(objdisbill.DMC_SLNO), "'", "''") & "', '" & .AR_SLNO & "', '" & .OAC_AMOUNT & "', "
                    ' OAC_CANCEL is placed without quotes, so its text must already be a valid SQL
                    ' literal such as a number or NULL.
                    tquery = tquery + .OAC_CANCEL & ",'" & .OAC_MHCODE & "','IPC' ) "
                    ocmd.CommandText = tquery
                    ocmd.ExecuteNonQuery()
                End With
            Next

            '-------2OCT2013---Added For UnLink---
            For Each SrSlno As String In objdisbill.SR_SLNOlist
                tquery = " UPDATE PATSURGERY SET DMC_SLNO = '" & Replace(CStr(objdisbill.DMC_SLNO), "'", "''") & "' WHERE SR_SLNO = '" & SrSlno & "'"
                ocmd.CommandText = tquery
                ocmd.ExecuteNonQuery()
            Next
            '------------

            '----------------16APR2014---
            tquery = " UPDATE PBILLMAST SET DMC_SLNO = '" & Replace(CStr(objdisbill.DMC_SLNO), "'", "''") & "' WHERE ip_no = '" & objdisbill.IP_NO & "' and nvl(BMC_CANCEL,'N')='N' AND BMC_CACR = 'I'"
            ocmd.CommandText = tquery
            ocmd.ExecuteNonQuery()

            tquery = " UPDATE BILLMAST SET DMC_SLNO = '" & Replace(CStr(objdisbill.DMC_SLNO), "'", "''") & "' WHERE ip_no = '" & objdisbill.IP_NO & "' and nvl(BMC_CANCEL,'N')='N' AND BMC_CACR = 'I'"
            ocmd.CommandText = tquery
            ocmd.ExecuteNonQuery()

            ' Non-cancelled visits of the admission are linked to the bill, with a null cancel
            ' flag counted as not cancelled, as for the bills above.
            tquery = " UPDATE PATVISIT SET DMC_SLNO = '" & Replace(CStr(objdisbill.DMC_SLNO), "'", "''") & "' WHERE ip_no = '" & objdisbill.IP_NO & "' and nvl(VSC_CANCEL,'N')='N'"
            ocmd.CommandText = tquery
            ocmd.ExecuteNonQuery()

            ' Non-cancelled services of the admission are linked to the bill in the same way.
            tquery = " UPDATE PATSERVICE SET DMC_SLNO = '" & Replace(CStr(objdisbill.DMC_SLNO), "'", "''") & "' WHERE ip_no = '" & objdisbill.IP_NO & "' and nvl(SVC_CANCEL,'N')='N'"
            ocmd.CommandText = tquery
            ocmd.ExecuteNonQuery()
            '------------

            '-----Added On 05Sep2015
            Dim inssln As String
            ' Nvl returns 'N' when the admission has no insurance serial. Otherwise that insurance
            ' record is marked as used once the bill is saved.
            tquery = "Select Nvl(Ins_Slno,'N') Ins_Slno From Ipadmiss Where Ip_No = '" & objdisbill.IP_NO & "'"
            ocmd.CommandText = tquery
            inssln = CStr(ocmd.ExecuteScalar())
            If inssln <> "N" Then
                tquery = "Update Patinsurance Set Inc_Used = 'Y' Where Ins_Slno = '" & inssln & "'"
                ocmd.CommandText = tquery
                ocmd.ExecuteNonQuery()
            End If
            '----------
            tquery = " INSERT INTO APPLOG ( "
            tquery = tquery + "   APC_MODULE, APD_DATE,  "
            tquery = tquery + "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            tquery = tquery + "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            tquery = tquery + "   PT_NO, US_CODE, APC_REASON,  "
            tquery = tquery + "   DA_CODE)  "
            tquery = tquery + "VALUES ("
            tquery = tquery + " 'IP', "
            tquery = tquery + " SYSDATE , "
            tquery = tquery + " '" & objdisbill.DM_NO & "', "
            tquery = tquery + " SYSDATE , "
            tquery = tquery + " 'DISCHARGE BILLING', "
            ' Customer names inside the before and after texts may contain quotes, so both are
            ' escaped here.
            tquery = tquery + " '" & Replace(oldtotamtdiffusercode, "'", "''") & "', "
            tquery = tquery + " 'M', "
            tquery = tquery + "'" & Replace(newtotamtdiffusercode, "'", "''") & "', "
            tquery = tquery + " '" & objdisbill.PT_NO & "', "
            '---Reversed on 07Sep2015
            'Added on 08Sep2015
            tquery = tquery + " '" & HttpContext.Current.Session("UserCode") & "' , "
            'end added
            tquery = tquery + " '" & reason.Replace("'", "''") & "', "
            ' The reason and daCode come straight from the caller and are quote-escaped like the
            ' other free text.
            tquery = tquery + " '" & Replace(daCode, "'", "''") & "' ) "
            ocmd.CommandText = tquery
            ocmd.ExecuteNonQuery()
            ' The block-log entry for this bill on screen DBED is removed as the last statement,
            ' so it disappears only when all the other writes commit.
            tquery = "Delete From Transblckiplog Where Trc_Pkslno = '" & Replace(CStr(objdisbill.DMC_SLNO), "'", "''") & "' And Trc_Screen = 'DBED'"
            ocmd.CommandText = tquery
            ocmd.ExecuteNonQuery()
            '-----------
            sqlTrans.Commit()
            ocnn.Close()
            ' The serial returned is the one the caller passed in; an edit never changes it.
            Return objdisbill.DMC_SLNO

        Catch ex As Exception
            ' Rollback runs only when a transaction was started, undoing every statement executed
            ' so far.
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            ' The log records the class and method names, the exception message and the request
            ' URL, and passes the exception itself to the logger.
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException, so callers see the message "Failed
            ' " with the real cause underneath.
            Throw New Exception("Failed ", ex)
        Finally
            ' Close runs on every path; calling it again after the Close before the commit is
            ' harmless because closing an already closed OleDbConnection does nothing.
            ocnn.Close()


        End Try

    End Function


End Class
