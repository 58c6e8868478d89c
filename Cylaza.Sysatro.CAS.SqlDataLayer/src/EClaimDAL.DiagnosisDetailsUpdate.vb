' Saves the diagnosis rows of one claim in a single Oracle transaction over OLE DB, for the
' inpatient module (smodule "IPC") or the outpatient one. UpadateDiagnosisDetails walks the
' requested items in order. The first item with no key causes a new header row to be created under
' a table lock, and later keyless items reuse the key of the item before them. Each item is then
' deleted, inserted or updated in its module's diagnosis table, depending on its check state and
' on how its stored code compares with its current code. Doctor, dates and ages come from the
' first row of the passed DataTable, while patient, visit and user come from the DTO. An exception
' inside the loop rolls back every statement run so far.
#Region "Imports"
Imports System.Web
Imports System.Web.Mail
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.EClaimDia
Imports Cylaza.Sysatro.CAS.Core.EClaimSaveDTO
Imports Microsoft.VisualBasic

#End Region

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

#Region "UpadateDiagnosisDetails"

    ''' <summary>
    ''' Returns True after committing, or False after a logged rollback. If RequestedComponents is
    ''' empty, the loop is skipped, an empty transaction is committed and True is returned. Opening
    ''' the connection and starting the transaction happen before the Try, so failures there reach
    ''' the caller as exceptions instead of returning False.
    ''' </summary>
    Public Function UpadateDiagnosisDetails(ByVal _EClaimSaveDto As EClaimSaveDto, ByVal _dtDia As DataTable) As Boolean

        ' Supplies both the clinic connection string and the SaveTextToFile logger used in the
        ' Catch block.
        Dim simpleAppSettings As New AppSettings()
        Dim strQuery As String = ""
        ' Filled at most once, by the key query for the first item, so it never holds rows from
        ' more than one query.
        Dim Dt As New DataTable
        ' intCnt carries the key used by the previous item, and intJ counts the items processed so
        ' far. Together they let keyless items after the first share one header key.
        Dim intCnt As Integer = 0
        Dim intJ As Integer = 0

        Dim objOleDbConnectionClinic As New OleDb.OleDbConnection()
        Dim objOleDbcommand As New OleDb.OleDbCommand()
        Dim strMultihosp As String
        ' Read once before the loop. A value of "Y" adds an OPC_MHCODE filter or column to every
        ' outpatient diagnosis statement, but not to any inpatient one.
        strMultihosp = GetMultihosp()

        objOleDbConnectionClinic.ConnectionString = simpleAppSettings.GetConnectionStringClinic()
        objOleDbConnectionClinic.Open()

        objOleDbcommand.Connection = objOleDbConnectionClinic

        Dim Trans As OleDb.OleDbTransaction
        Trans = objOleDbConnectionClinic.BeginTransaction
        ' An OleDbCommand must be given the pending transaction before it can run on a connection
        ' that has one. Every statement below reuses this single command, so all of them join the
        ' same transaction.
        objOleDbcommand.Transaction = Trans
        Try
            For Each EclaimSaveDETAILSDto As EclaimSaveDETAILSDto In _EClaimSaveDto.RequestedComponents
                Dim Diacode As String = EclaimSaveDETAILSDto.itcDesc
                Dim Icddesc As String = EclaimSaveDETAILSDto.Iccdesc
                Dim IcdCode As String = EclaimSaveDETAILSDto.icdCode
                Dim primary As String = EclaimSaveDETAILSDto.primary
                Dim report As String = EclaimSaveDETAILSDto.odnReport
                Dim chkselect As Boolean = EclaimSaveDETAILSDto.Chkselect
                Dim chkItemselect As String = EclaimSaveDETAILSDto.itemSelect
                ' A nonzero Primkey names an existing header. Zero means the item has no header
                ' yet.
                Dim Opnkey As Int32 = EclaimSaveDETAILSDto.Primkey
                Dim PrimaryNumber As String = EclaimSaveDETAILSDto.prinCode
                Dim Odnreport As String = EclaimSaveDETAILSDto.finalCode
                Dim strcode As String = EclaimSaveDETAILSDto.itCode
                Dim SelectedIcdcode As String = EclaimSaveDETAILSDto.orgIcdcode

                ' A keyless item after the first takes the previous item's key. For example, if
                ' the first item got key 42, a second item with Primkey 0 also writes under 42 and
                ' creates no second header.
                If Opnkey = 0 And intJ >= 1 Then
                    Opnkey = intCnt
                End If
                ' Only the first item can create a header. A later keyless item never reaches this
                ' branch, because intJ is at least 1 by then.
                If Opnkey = 0 And intJ = 0 Then
                    If _EClaimSaveDto.smodule = "IPC" Then
                        ' The lock is held until commit or rollback, so no concurrent save can
                        ' compute the same next Ds_Slno.
                        objOleDbcommand.CommandText = "LOCK TABLE Dischargesummary IN EXCLUSIVE MODE"
                        objOleDbcommand.ExecuteNonQuery()
                        ' Inpatient keys step by 1. For example, a highest Ds_Slno of 40 gives 41,
                        ' and Nvl turns the empty-table maximum into 0, giving 1.
                        strQuery = "Select Nvl(Max(Ds_Slno),0)+1 PrimKey From Dischargesummary"
                    Else
                        ' Outpatient keys step by 2 from the highest existing key; for example, a
                        ' highest Opn_Key of 40 gives 42, and an empty table gives 2.
                        ' The table lock is held until commit or rollback, so no other save can read
                        ' the same maximum key before this header is inserted.
                        objOleDbcommand.CommandText = "Lock Table Oppatientconsult In Exclusive Mode"
                        objOleDbcommand.ExecuteNonQuery()
                        strQuery = "Select Nvl(Max(Opn_Key),0)+2 PrimKey From Oppatientconsult"
                    End If

                    Dim dtResults As New DataSet
                    objOleDbcommand.CommandText = strQuery

                    ' The Using block closes the reader before the same command and connection run
                    ' the insert that follows.
                    Using RDR As OleDb.OleDbDataReader = objOleDbcommand.ExecuteReader
                        Dt.Load(RDR)
                    End Using

                    If Dt.Rows.Count > 0 Then
                        ' Nvl in both key queries keeps PrimKey from being null, so the row read
                        ' here holds the computed key.
                        Opnkey = IIf(IsDBNull(Dt.Rows(0)("PrimKey")), "", Dt.Rows(0)("PrimKey"))
                    End If
                    ' Opnkey and the date and age expressions are written straight into the SQL
                    ' text, while the remaining values are bound as "?" parameters. OLE DB binds
                    ' these by position, so each AddWithValue must follow the order of the
                    ' question marks.
                    If _EClaimSaveDto.smodule = "IPC" Then
                        ' The .NET pattern and the Oracle mask must describe the same layout. For
                        ' example, 14:05 on a 12-hour clock is written as 02:05:00 PM (the invariant
                        ' culture gives "/" and AM or PM whatever the server culture), and the AM
                        ' in the mask accepts PM as well.
                        strQuery = "Insert Into Dischargesummary (Ds_Slno,Ip_No,Pt_No,Do_Code,Us_Code,Ipd_Date,Ipd_Disc,Ipc_Status, " _
                        & "Datafrom,Edt_Date,Ptn_Yearage,Ptn_Monthage,Ptn_Dayage) Values( " & Opnkey & ",?,?, " _
                        & "?, " _
                        & "?, " _
                        & IIf(IsDBNull(_dtDia.Rows(0)("Ipd_Date")), "NULL", "To_Date('" & String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:dd/MM/yyyy hh:mm:ss tt}", _dtDia.Rows(0)("Ipd_Date")) & "','dd/MM/yyyy hh:mi:ss AM')") & ", " _
                        & IIf(IsDBNull(_dtDia.Rows(0)("Ipd_Disc")), "NULL", "To_Date('" & Format(_dtDia.Rows(0)("Ipd_Disc"), "dd/MM/yyyy") & "','dd/MM/yyyy')") & ", " _
                        & "'Y','W',Sysdate, " _
                        & IIf(IsDBNull(_dtDia.Rows(0)("Ptn_Yearage")), "NULL", Val(_dtDia.Rows(0)("Ptn_Yearage"))) & ", " _
                        & IIf(IsDBNull(_dtDia.Rows(0)("Ptn_Monthage")), "NULL", Val(_dtDia.Rows(0)("Ptn_Monthage"))) & ", " _
                        & IIf(IsDBNull(_dtDia.Rows(0)("Ptn_Dayage")), "NULL", Val(_dtDia.Rows(0)("Ptn_Dayage"))) & ")"
                        ' The order here is Ip_No from VscSlno, then Pt_No, Do_Code and Us_Code.
                        ' Concatenating with "" turns a Nothing string into an empty one before it
                        ' is bound.
                        objOleDbcommand.Parameters.Clear()
                        objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.VscSlno & "")
                        objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.Ptno & "")
                        ' Every header and diagnosis write reads from _dtDia.Rows(0), so the table
                        ' needs at least one row whenever something is inserted or updated.
                        objOleDbcommand.Parameters.AddWithValue("?", _dtDia.Rows(0)("Do_Code"))
                        objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.UserID & "")
                    Else
                        Dim strDate As String
                        ' A null vsd_date selects the second outpatient insert, which has one
                        ' fewer bound parameter.
                        strDate = IIf(IsDBNull(_dtDia.Rows(0)("vsd_date")), "", _dtDia.Rows(0)("vsd_date"))

                        If strDate <> "" Then
                            strDate = "To_Date('" & Format(_dtDia.Rows(0)("vsd_date"), "dd/MM/yyyy") & "','dd/MM/yyyy')"

                            ' Every Flg column is set to 'Y' and Datafrom to 'W'. Ent_Date takes
                            ' the database time from Sysdate.
                            strQuery = "Insert Into Oppatientconsult(Opn_Key, Vsc_Slno, Pt_No, Do_Code, Vsd_Date, Us_Code, Ent_Date," _
                            & "Flgfollowup, Flgcomplaints,Flgpresent, Flgpast, Flgfamily, Flggeneral, Flglocal, Flgotherreports," _
                            & "Flgprocedure,Datafrom,Ptn_Yearage, Ptn_Monthage,Ptn_Dayage) Values (" & Opnkey & ",?,?, " _
                            & "?, " _
                            & strDate & ", " _
                            & "?,Sysdate,'Y','Y','Y','Y','Y','Y','Y','Y','Y','W', " _
                          & IIf(IsDBNull(_dtDia.Rows(0)("Yage")), "NULL", Val(_dtDia.Rows(0)("Yage"))) & ", " _
                          & IIf(IsDBNull(_dtDia.Rows(0)("Mage")), "NULL", Val(_dtDia.Rows(0)("Mage"))) & ", " _
                          & IIf(IsDBNull(_dtDia.Rows(0)("Dage")), "NULL", Val(_dtDia.Rows(0)("Dage"))) & ")"
                            ' Four parameters fill Vsc_Slno, Pt_No, Do_Code and Us_Code, matching
                            ' the four question marks.
                            objOleDbcommand.Parameters.Clear()
                            objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.VscSlno & "")
                            objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.Ptno & "")
                            objOleDbcommand.Parameters.AddWithValue("?", _dtDia.Rows(0)("Do_Code"))
                            objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.UserID & "")
                        Else
                            strDate = ""
                            ' With no visit date, both Vsc_Slno and vsd_date are written as the
                            ' literal '' rather than bound. That leaves three question marks, for
                            ' Pt_No, Do_Code and Us_Code.
                            strQuery = "Insert Into Oppatientconsult(Opn_Key, Vsc_Slno, Pt_No, Do_Code,vsd_date, " _
                           & " Us_Code, Ent_Date,Flgfollowup, Flgcomplaints,Flgpresent, Flgpast, Flgfamily, Flggeneral, Flglocal, Flgotherreports," _
                           & "Flgprocedure,Datafrom,Ptn_Yearage, Ptn_Monthage,Ptn_Dayage) Values (" & Opnkey & ",'',?, " _
                           & "?, " _
                           & "'" & strDate & "', " _
                           & "?,Sysdate,'Y','Y','Y','Y','Y','Y','Y','Y','Y','W', " _
                           & IIf(IsDBNull(_dtDia.Rows(0)("Yage")), "NULL", Val(_dtDia.Rows(0)("Yage"))) & ", " _
                           & IIf(IsDBNull(_dtDia.Rows(0)("Mage")), "NULL", Val(_dtDia.Rows(0)("Mage"))) & ", " _
                           & IIf(IsDBNull(_dtDia.Rows(0)("Dage")), "NULL", Val(_dtDia.Rows(0)("Dage"))) & ")"
                            objOleDbcommand.Parameters.Clear()
                            objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.Ptno & "")
                            objOleDbcommand.Parameters.AddWithValue("?", _dtDia.Rows(0)("Do_Code"))
                            objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.UserID & "")
                        End If
                    End If
                    ' Runs whichever of the three header inserts was built above, using the
                    ' parameters just bound.
                    objOleDbcommand.CommandText = strQuery
                    objOleDbcommand.ExecuteNonQuery()
                End If
                If _EClaimSaveDto.smodule = "IPC" Then
                    ' "&nbsp;" in orgIcdcode marks an item with no stored diagnosis.
                    If chkselect = False Then
                        ' "&nbsp;" as the original code marks an item with no stored diagnosis. An
                        ' unchecked item of that kind needs no change; a checked one is inserted.
                        If SelectedIcdcode.Trim = "&nbsp;" Then
                        ElseIf SelectedIcdcode.Trim <> IcdCode.Trim Or SelectedIcdcode.Trim = IcdCode.Trim Then
                            ' Trim on the column lets a padded stored code match the trimmed
                            ' orgIcdcode bound here.
                            strQuery = "Delete From Discharge_Diagnosis Where Ds_Slno = " & Opnkey & " And Trim(Icd_Code) = ?"
                            objOleDbcommand.Parameters.Clear()
                            objOleDbcommand.Parameters.AddWithValue("?", SelectedIcdcode.Trim)
                            objOleDbcommand.CommandText = strQuery
                            objOleDbcommand.ExecuteNonQuery()
                        End If
                    Else
                        If chkselect = True Then
                            If SelectedIcdcode.Trim = "&nbsp;" Then
                                ' The parameter order is Pt_No, Ipno from VscSlno, Do_Code,
                                ' Odn_Report from finalCode, Us_Code, Icd_Code, Dgcat_Code from
                                ' itCode, and Primary from prinCode. Ipno takes the visit number
                                ' in second place, while the header insert puts it first.
                                strQuery = "Insert Into Discharge_Diagnosis(Ds_Slno,Pt_No,Ipno,Do_Code,Odn_Report,Us_Code,Icd_Code,Dgcat_Code,Edt_Date,Datafrom,Primary) Values(" & Opnkey & ",?,?, " _
                                                  & "?, " _
                                                  & "?," _
                                                  & "?,?,?,Sysdate,'W',?)"
                                objOleDbcommand.Parameters.Clear()
                                objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.Ptno & "")
                                objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.VscSlno & "")
                                objOleDbcommand.Parameters.AddWithValue("?", _dtDia.Rows(0)("Do_Code"))
                                objOleDbcommand.Parameters.AddWithValue("?", Odnreport & "")
                                objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.UserID & "")
                                objOleDbcommand.Parameters.AddWithValue("?", IcdCode & "")
                                objOleDbcommand.Parameters.AddWithValue("?", strcode & "")
                                objOleDbcommand.Parameters.AddWithValue("?", PrimaryNumber & "")

                                objOleDbcommand.CommandText = strQuery
                                objOleDbcommand.ExecuteNonQuery()
                            ElseIf SelectedIcdcode.Trim <> IcdCode.Trim Then

                                strQuery = "Delete From Discharge_Diagnosis Where Ds_Slno = " & Opnkey & " And Trim(Icd_Code) = ?"
                                objOleDbcommand.Parameters.Clear()
                                objOleDbcommand.Parameters.AddWithValue("?", SelectedIcdcode.Trim)
                                objOleDbcommand.CommandText = strQuery
                                objOleDbcommand.ExecuteNonQuery()
                                If chkselect = True Then
                                    strQuery = "Insert Into Discharge_Diagnosis(Ds_Slno,Pt_No,Ipno,Do_Code,Odn_Report,Us_Code,Icd_Code,Dgcat_Code,Edt_Date,Datafrom,Primary) Values(" & Opnkey & ",?,?, " _
                                                  & "?, " _
                                                  & "?," _
                                                  & "?,?,?,Sysdate,'W',?)"
                                    objOleDbcommand.Parameters.Clear()
                                    objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.Ptno & "")
                                    objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.VscSlno & "")
                                    objOleDbcommand.Parameters.AddWithValue("?", _dtDia.Rows(0)("Do_Code"))
                                    objOleDbcommand.Parameters.AddWithValue("?", Odnreport & "")
                                    objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.UserID & "")
                                    objOleDbcommand.Parameters.AddWithValue("?", IcdCode & "")
                                    objOleDbcommand.Parameters.AddWithValue("?", strcode & "")
                                    objOleDbcommand.Parameters.AddWithValue("?", PrimaryNumber & "")
                                    objOleDbcommand.CommandText = strQuery
                                    objOleDbcommand.ExecuteNonQuery()
                                End If
                            ElseIf SelectedIcdcode.Trim = IcdCode.Trim Then
                                Dim ReportCode As String = Odnreport
                                Dim primaryCode As String = PrimaryNumber

                                ' Placeholder cells fall back to defaults: a report of "&nbsp;" is
                                ' saved as "1" and a primary value of "&nbsp;" as "2".
                                If ReportCode = "&nbsp;" Then ReportCode = 1
                                If primaryCode = "&nbsp;" Then primaryCode = 2
                                ' The WHERE clause matches on the trimmed stored code, which here
                                ' equals the current code.
                                strQuery = "Update Discharge_Diagnosis Set Odn_Report = ?," _
                                    & "Primary = ?, " _
                                    & "Edt_Date = Sysdate," _
                                    & "Us_Code = ?" _
                                    & " Where Ds_Slno = " & Opnkey & " And Trim(Icd_Code) = ?  "
                                objOleDbcommand.Parameters.Clear()
                                objOleDbcommand.Parameters.AddWithValue("?", ReportCode & "")
                                objOleDbcommand.Parameters.AddWithValue("?", primaryCode & "")
                                objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.UserID & "")
                                objOleDbcommand.Parameters.AddWithValue("?", SelectedIcdcode.Trim)
                                objOleDbcommand.CommandText = strQuery
                                objOleDbcommand.ExecuteNonQuery()
                            End If
                        End If
                    End If
                Else
                    ' The outpatient branch makes the same decisions as the inpatient one, against
                    ' Opdiagnosis keyed by Opn_Key. When multi-hospital mode is on, it also
                    ' narrows or fills by the item's MHcode.
                    If chkselect = False Then
                        If SelectedIcdcode.Trim = "&nbsp;" Then
                        ElseIf SelectedIcdcode.Trim <> IcdCode.Trim Or SelectedIcdcode.Trim = IcdCode.Trim Then
                            strQuery = "Delete From Opdiagnosis Where Opn_Key = " & Opnkey & " And Trim(Icd_Code) = ?"
                            objOleDbcommand.Parameters.Clear()
                            objOleDbcommand.Parameters.AddWithValue("?", SelectedIcdcode.Trim)
                            If strMultihosp = "Y" Then
                                ' The leading space keeps the extra condition apart from the final
                                ' "?". MHcode is bound after the code, matching the question-mark
                                ' order.
                                strQuery = strQuery & " AND OPC_MHCODE=? "
                                objOleDbcommand.Parameters.AddWithValue("?", EclaimSaveDETAILSDto.MHcode & "")
                            End If
                            objOleDbcommand.CommandText = strQuery
                            objOleDbcommand.ExecuteNonQuery()
                        End If
                    Else
                        If chkselect = True Then
                            If SelectedIcdcode.Trim = "&nbsp;" Then
                                ' The column list is left open so that OPC_MHCODE can be added
                                ' before the closing parenthesis.
                                strQuery = "Insert Into Opdiagnosis(Opn_Key,Vsc_Slno,Pt_No,Do_Code,Odn_Report,Us_Code,Odn_Opkey, Icd_Code,Dgcat_Code,Datafrom,Edt_Date,Primary "
                                If strMultihosp = "Y" Then
                                    strQuery = strQuery & ",OPC_MHCODE"
                                End If
                                ' Opnkey fills both Opn_Key and Odn_Opkey, so a new row points at
                                ' its own header key.
                                strQuery = strQuery & " ) Values(" & Opnkey & ",?, " _
                                                  & "?, " _
                                                  & "?, " _
                                                  & "?," _
                                                  & "?," & Opnkey & ",?,?,'W',Sysdate,?"
                                objOleDbcommand.Parameters.Clear()
                                objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.VscSlno & "")
                                objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.Ptno & "")
                                objOleDbcommand.Parameters.AddWithValue("?", _dtDia.Rows(0)("Do_Code"))
                                objOleDbcommand.Parameters.AddWithValue("?", Odnreport & "")
                                objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.UserID & "")
                                objOleDbcommand.Parameters.AddWithValue("?", IcdCode & "")
                                objOleDbcommand.Parameters.AddWithValue("?", strcode & "")
                                objOleDbcommand.Parameters.AddWithValue("?", PrimaryNumber & "")
                                ' The extra "?" and its MHcode parameter are both added last, so
                                ' the column, the placeholder and the bound value stay in the same
                                ' position.
                                If strMultihosp = "Y" Then
                                    strQuery = strQuery & ",?"
                                    objOleDbcommand.Parameters.AddWithValue("?", EclaimSaveDETAILSDto.MHcode & "")
                                End If
                                ' The statement is only closed here, after the optional OPC_MHCODE
                                ' value has been appended.
                                strQuery = strQuery & " )"
                                objOleDbcommand.CommandText = strQuery
                                objOleDbcommand.ExecuteNonQuery()
                            ElseIf SelectedIcdcode.Trim <> IcdCode.Trim Then

                                ' In multi-hospital mode, the delete of the old code is limited to
                                ' rows for this item's MHcode.
                                strQuery = "Delete From Opdiagnosis Where Opn_Key = " & Opnkey & " And Trim(Icd_Code) = ?"
                                objOleDbcommand.Parameters.Clear()
                                objOleDbcommand.Parameters.AddWithValue("?", SelectedIcdcode.Trim)
                                If strMultihosp = "Y" Then
                                    strQuery = strQuery & " AND OPC_MHCODE=? "
                                    objOleDbcommand.Parameters.AddWithValue("?", EclaimSaveDETAILSDto.MHcode & "")
                                End If
                                objOleDbcommand.CommandText = strQuery
                                objOleDbcommand.ExecuteNonQuery()
                                If chkselect = True Then
                                    strQuery = "Insert Into Opdiagnosis(Opn_Key,Vsc_Slno,Pt_No,Do_Code,Odn_Report,Us_Code,Odn_Opkey, Icd_Code,Dgcat_Code,Datafrom,Edt_Date,Primary"
                                    If strMultihosp = "Y" Then
                                        strQuery = strQuery & ",OPC_MHCODE"
                                    End If
                                    strQuery = strQuery & " ) Values(" & Opnkey & ",?, " _
                                        & "?, " _
                                        & "?, " _
                                        & "?," _
                                        & "?," & Opnkey & ",?,?,'W',Sysdate,?"
                                    ' The parameter order is Vsc_Slno, Pt_No, Do_Code, Odn_Report,
                                    ' Us_Code, Icd_Code, Dgcat_Code and Primary, with MHcode added
                                    ' last when enabled. Vsc_Slno comes before Pt_No here, the
                                    ' reverse of the inpatient diagnosis insert.
                                    objOleDbcommand.Parameters.Clear()
                                    objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.VscSlno & "")
                                    objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.Ptno & "")
                                    objOleDbcommand.Parameters.AddWithValue("?", _dtDia.Rows(0)("Do_Code"))
                                    objOleDbcommand.Parameters.AddWithValue("?", Odnreport & "")
                                    objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.UserID & "")
                                    objOleDbcommand.Parameters.AddWithValue("?", IcdCode & "")
                                    objOleDbcommand.Parameters.AddWithValue("?", strcode & "")
                                    objOleDbcommand.Parameters.AddWithValue("?", PrimaryNumber & "")

                                    If strMultihosp = "Y" Then
                                        strQuery = strQuery & ",?"
                                        objOleDbcommand.Parameters.AddWithValue("?", EclaimSaveDETAILSDto.MHcode & "")
                                    End If
                                    strQuery = strQuery & " )"

                                    objOleDbcommand.CommandText = strQuery
                                    objOleDbcommand.ExecuteNonQuery()
                                End If
                            ElseIf SelectedIcdcode.Trim = IcdCode.Trim Then
                                Dim ReportCode As String = Odnreport
                                Dim primaryCode As String = PrimaryNumber

                                ' The same placeholder defaults as the inpatient update apply
                                ' here. Assigning the numbers to string variables stores them as
                                ' "1" and "2".
                                If ReportCode = "&nbsp;" Then ReportCode = 1
                                If primaryCode = "&nbsp;" Then primaryCode = 2
                                strQuery = "Update Opdiagnosis Set Odn_Report = ?," _
                                    & "Primary = ?, " _
                                    & "Edt_Date = Sysdate," _
                                    & "Us_Code = ?" _
                                    & " Where Opn_Key = " & Opnkey & " And Trim(Icd_Code) = ? "
                                objOleDbcommand.Parameters.Clear()
                                objOleDbcommand.Parameters.AddWithValue("?", ReportCode & "")
                                objOleDbcommand.Parameters.AddWithValue("?", primaryCode & "")
                                objOleDbcommand.Parameters.AddWithValue("?", _EClaimSaveDto.UserID & "")
                                objOleDbcommand.Parameters.AddWithValue("?", SelectedIcdcode.Trim)
                                If strMultihosp = "Y" Then
                                    ' No space is added before AND, so the trailing space after
                                    ' the last "?" in the base statement is what keeps the SQL
                                    ' valid.
                                    strQuery = strQuery & "AND OPC_MHCODE=?"
                                    objOleDbcommand.Parameters.AddWithValue("?", EclaimSaveDETAILSDto.MHcode & "")
                                End If
                                objOleDbcommand.CommandText = strQuery
                                objOleDbcommand.ExecuteNonQuery()
                            End If
                        End If
                    End If
                End If
                ' Records this item's key for the next keyless item. This holds whether the key
                ' came from Primkey, from the previous item, or from the newly inserted header.
                intCnt = Opnkey
                intJ = intJ + 1
            Next
            ' Committing releases the table lock taken for a new header.
            Trans.Commit()
            objOleDbConnectionClinic.Close()
            Return True
        Catch ex As Exception
            ' The log entry reads HttpContext.Current.Request.RawUrl, so it needs a current web
            ' request when it runs.
            simpleAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Undoes every header and diagnosis write made in this call and releases any table
            ' lock taken. The caller sees only False.
            Trans.Rollback()
            Return False

        Finally
            ' Disposing the connection also closes it on the failure path, where it is not closed
            ' explicitly.
            objOleDbcommand.Dispose()
            objOleDbConnectionClinic.Dispose()
        End Try

    End Function

#End Region

End Class
