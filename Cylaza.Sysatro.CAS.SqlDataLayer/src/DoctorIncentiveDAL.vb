' Gathers a hospital's bills, receipts, refunds and inpatient service entries into one list for
' editing doctor incentives, read over OLE DB into a DataTable. GetBillsForIncentiveEdit chooses
' the sources from a type code. For each source it appends an Oracle SELECT with the same fourteen
' columns plus a filter fragment from the caller, and it binds the session's HoCode to every
' hospital-code placeholder in the order they appear. With type A all six sources are joined by
' UNION ALL, and the combined rows come back newest first. Any failure is logged through
' AppSettings and yields Nothing.
Imports System.Data.OleDb
Imports System.IO
Imports Cylaza.Sysatro.CAS.DataLayer.CoreDataAccess
Imports System.Web
Partial Public Class DoctorIncentiveDAL

    ''' <summary>
    ''' sType picks one source: L (Billmast, 'Lab Bill'), R (Billmast with Scanresult, 'Radiology
    ''' Bill'), O (Receiptmast), LR (Refundbillmast), OR (Refundreceiptmast), S (Patservice), or A
    ''' for all six. dicFilter must hold the key of each chosen source, so all six for A, and each
    ''' value is an SQL fragment that starts with its own And. A missing key throws
    ''' KeyNotFoundException, which the Catch turns into Nothing. Any other sType leaves the inner
    ''' query empty, so execution fails and Nothing is returned.
    ''' </summary>
    Public Function GetBillsForIncentiveEdit(ByVal dicFilter As Dictionary(Of String, String), ByVal sType As String) As DataTable
        Dim strFilterCondition As String
        Dim strBillType As String = ""
        Dim dataTable As New DataTable
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        Dim classDbFunctions As New ClassDbFunctions

        Try

            oleDbConnection.ConnectionString = appSettings.GetConnectionString()
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection

            ' For lab bills the doctor is the one on the bill itself (Billmast.Do_Code).
            ' strFilterCondition is not reset here, but it is still unset at this point, and
            ' concatenating Nothing adds no text.
            If sType = "L" Or sType = "A" Then
                If Not dicFilter("L") = "" Then
                    strFilterCondition = dicFilter("L")

                    ' A filter that ends in a dangling AND is trimmed so the statement does not
                    ' end with a bare operator: "And Bmd_Date >= x AND" loses its last four
                    ' characters and becomes "And Bmd_Date >= x". The test runs on the upper-cased
                    ' text, so " and" is trimmed too.
                    If Strings.Right((strFilterCondition.ToUpper), 4) = " AND" Then
                        strFilterCondition = strFilterCondition.Substring(0, strFilterCondition.Length - 4)
                    End If
                End If

                ' Every branch selects the same fourteen columns, in the same order and under the
                ' same aliases, which UNION ALL and the outer SELECT require. Bmd_Date is kept raw
                ' beside the formatted Billdate so it can be used for sorting. Payment codes not
                ' listed in the CASE give a null Paymenttype. Sac_Alias is the patient's
                ' salutation, while the doctor's salutation comes from the scalar subquery inside
                ' Docname.
                strBillType = "Select 'L' Mtype,Bm_No Billno,Bmc_Slno Billslno, To_Char(Billmast.Bmd_Date,'dd/MM/yyyy hh12:mi:ss AM')" & _
                              " Billdate,Billmast.Bmd_Date Bmd_Date, Bmc_Ipop Billtype,'Lab Bill' Smodule, Case" & _
                              " When Billmast.Bmc_Cacr  ='O' Then 'OP-Credit' When Billmast.Bmc_Cacr ='C' Then" & _
                              " 'Cash' When Billmast.Bmc_Cacr ='R' Then 'Credit' When Billmast.Bmc_Cacr ='M'" & _
                              " Then 'Complimentary' When Billmast.Bmc_Cacr ='I' Then 'InPatient' End Paymenttype," & _
                              " Billmast.Pt_No,Sac_Alias,Initcap(Billmast.Ptc_Name) Ptname, Billmast.Bmn_Netamt Amount,Initcap(Users.Usc_Name)" & _
                              " Username, Initcap((Select Sac_Alias From Salutation Where Salutation.Sa_Code  = Doctor.Sa_Code) || ' ' || Doctor.Doc_Name )" & _
                              " Docname From Billmast,Doctor,Users,Patient,Salutation Where Billmast.Do_Code =" & _
                              " Doctor.Do_Code And Billmast.Us_Code = Users.Us_Code And Billmast.Pt_No = Patient.Pt_No" & _
                              " And Patient.Sa_Code = Salutation.Sa_Code" & _
                              " And Billmast.Mh_Code = ? " & _
                              "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
                              strFilterCondition
                ' OLE DB binds ? placeholders by position, so each branch adds its hospital-code
                ' values in the same order its text is appended. Convert.ToString turns a missing
                ' session value into an empty string.
                oleDbCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))

                ' With A, every branch except S ends in UNION ALL; S is appended last, so the
                ' chain never ends with a dangling UNION.
                If sType = "A" Then
                    strBillType = strBillType & " Union All "
                End If
            End If

            ' Radiology bills are credited to the radiology doctor on the scan result
            ' (Scanresult.Src_Raddocode), not to the bill's own doctor. Because of the inner join,
            ' bills without a Scanresult row are left out.
            If sType = "R" Or sType = "A" Then
                ' Reset so that a filter kept from an earlier branch is not appended to this one.
                strFilterCondition = ""
                If Not dicFilter("R") = "" Then
                    strFilterCondition = dicFilter("R")

                    If Strings.Right((strFilterCondition.ToUpper), 4) = " AND" Then
                        strFilterCondition = strFilterCondition.Substring(0, strFilterCondition.Length - 4)
                    End If
                End If

                strBillType = strBillType & "Select 'R' Mtype,Billmast.Bm_No Billno,Billmast.Bmc_Slno Billslno, To_Char(Billmast.Bmd_Date,'dd/MM/yyyy hh12:mi:ss AM')" & _
                              " Billdate,Billmast.Bmd_Date Bmd_Date, Bmc_Ipop Billtype,'Radiology Bill' Smodule, Case" & _
                              " When Billmast.Bmc_Cacr  ='O' Then 'OP-Credit' When Billmast.Bmc_Cacr ='C' Then" & _
                              " 'Cash' When Billmast.Bmc_Cacr ='R' Then 'Credit' When Billmast.Bmc_Cacr ='M'" & _
                              " Then 'Complimentary' When Billmast.Bmc_Cacr ='I' Then 'InPatient' End Paymenttype," & _
                              " Billmast.Pt_No,Sac_Alias,Initcap(Billmast.Ptc_Name) Ptname, Billmast.Bmn_Netamt Amount,Initcap(Users.Usc_Name)" & _
                              " Username, Initcap((Select Sac_Alias From Salutation Where Salutation.Sa_Code  = Doctor.Sa_Code) || ' ' || Doctor.Doc_Name )" & _
                              " Docname From Billmast,Doctor,Users,Patient,Salutation,Scanresult Where Scanresult.Src_Raddocode =" & _
                              " Doctor.Do_Code And Billmast.Bmc_Slno = Scanresult.Bmc_Slno And Billmast.Us_Code = Users.Us_Code And Billmast.Pt_No = Patient.Pt_No" & _
                              " And Patient.Sa_Code = Salutation.Sa_Code" & _
                              " And Billmast.Mh_Code = ? " & _
                              "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
                              strFilterCondition
                oleDbCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))

                If sType = "A" Then
                    strBillType = strBillType & " Union All "
                End If
            End If

            ' OP receipts have no IP/OP column, so Billtype is the literal 'Op', and the patient
            ' name is taken from Patient rather than from the receipt.
            If sType = "O" Or sType = "A" Then
                strFilterCondition = ""
                If Not dicFilter("O") = "" Then
                    strFilterCondition = dicFilter("O")

                    If Strings.Right((strFilterCondition.ToUpper), 4) = " AND" Then
                        strFilterCondition = strFilterCondition.Substring(0, strFilterCondition.Length - 4)
                    End If
                End If

                strBillType = strBillType & "Select 'O' Mtype,Rp_No Billno,Receiptmast.Rpc_Slno Billslno, " & _
                              "To_Char(Receiptmast.Rpd_Date,'dd/MM/yyyy hh12:mi:ss AM') Billdate,Receiptmast.Rpd_Date Bmd_Date, " & _
                              "'Op' Billtype,'Op Bill' Smodule, " & _
                              "Case When Receiptmast.Rpc_Cacr  ='O' Then 'OP-Credit' " & _
                              "When Receiptmast.Rpc_Cacr ='C' Then 'Cash' " & _
                              "When Receiptmast.Rpc_Cacr ='R' Then 'Credit' " & _
                              "When Receiptmast.Rpc_Cacr ='M' Then 'Complimentary' " & _
                              "When Receiptmast.Rpc_Cacr ='I' Then 'InPatient' End Paymenttype, " & _
                              "Receiptmast.Pt_No,Sac_Alias,Initcap(Patient.Ptc_Ptname) Ptname, " & _
                              "Receiptmast.Rpn_Netamt Amount,Initcap(Users.Usc_Name) Username, " & _
                              "Initcap((Select Sac_Alias From Salutation Where " & _
                              "Salutation.Sa_Code  = Doctor.Sa_Code) || ' ' || Doctor.Doc_Name ) Docname " & _
                              "From Receiptmast,Doctor,Users,Patient,Salutation " & _
                              "Where Receiptmast.Do_Code = Doctor.Do_Code " & _
                              "And Receiptmast.Pt_No = Patient.Pt_No " & _
                              "And Receiptmast.Us_Code = Users.Us_Code " & _
                              "And Patient.Sa_Code = Salutation.Sa_Code " & _
                              "And Receiptmast.Mh_Code = ? " & _
                              "And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' " & _
                              strFilterCondition
                oleDbCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))

                If sType = "A" Then
                    strBillType = strBillType & " Union All "
                End If
            End If

            ' For bill refunds, the refund row is joined to its original bill through Bmc_Slno,
            ' and doctor, patient and user come from that bill. Both the bill and the refund must
            ' be uncancelled and must belong to the session's hospital.
            If sType = "LR" Or sType = "A" Then
                strFilterCondition = ""
                If Not dicFilter("LR") = "" Then
                    strFilterCondition = dicFilter("LR")

                    If Strings.Right((strFilterCondition.ToUpper), 4) = " AND" Then
                        strFilterCondition = strFilterCondition.Substring(0, strFilterCondition.Length - 4)
                    End If
                End If

                strBillType = strBillType & "Select 'LR' Mtype,Rf_No Billno,Refundbillmast.Rfc_Slno Billslno, " & _
                              "To_Char(Refundbillmast.Rfd_Date,'dd/MM/yyyy hh12:mi:ss AM') Billdate,Refundbillmast.Rfd_Date Bmd_Date, " & _
                              "'Op' Billtype,'Op Bill' Smodule, " & _
                              "Case When Refundbillmast.Rfc_Cacr  ='O' Then 'OP-Credit' " & _
                              "When Refundbillmast.Rfc_Cacr ='C' Then 'Cash' " & _
                              "When Refundbillmast.Rfc_Cacr ='R' Then 'Credit' " & _
                              "When Refundbillmast.Rfc_Cacr ='M' Then 'Complimentary' " & _
                              "When Refundbillmast.Rfc_Cacr ='I' Then 'InPatient' End Paymenttype, " & _
                              "Billmast.Pt_No,Sac_Alias,Initcap(Patient.Ptc_Ptname) Ptname, " & _
                              "Refundbillmast.Rfn_Netamt Amount,Initcap(Users.Usc_Name) Username, " & _
                              "Initcap((Select Sac_Alias From Salutation Where " & _
                              "Salutation.Sa_Code  = Doctor.Sa_Code) || ' ' || Doctor.Doc_Name ) Docname " & _
                              "From Refundbillmast,Billmast,Doctor,Users,Patient,Salutation " & _
                              "Where Refundbillmast.Bmc_Slno = Billmast.Bmc_Slno " & _
                              "And Billmast.Do_Code = Doctor.Do_Code " & _
                              "And Billmast.Pt_No = Patient.Pt_No " & _
                              "And Billmast.Us_Code = Users.Us_Code " & _
                              "And Patient.Sa_Code = Salutation.Sa_Code " & _
                              "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
                              "And Billmast.Mh_Code = ? " & _
                              "And Refundbillmast.Mh_Code = ? " & _
                              "And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' " & _
                              strFilterCondition
                ' This branch has two placeholders (Billmast.Mh_Code, then
                ' Refundbillmast.Mh_Code), so the same value is bound twice.
                oleDbCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
                oleDbCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))

                If sType = "A" Then
                    strBillType = strBillType & " Union All "
                End If
            End If

            ' Receipt refunds join to their original receipt through Rpc_Slno. This CASE has no
            ' 'I' arm, so that code yields a null Paymenttype here.
            If sType = "OR" Or sType = "A" Then
                strFilterCondition = ""
                If Not dicFilter("OR") = "" Then
                    strFilterCondition = dicFilter("OR")

                    If Strings.Right((strFilterCondition.ToUpper), 4) = " AND" Then
                        strFilterCondition = strFilterCondition.Substring(0, strFilterCondition.Length - 4)
                    End If
                End If

                strBillType = strBillType & "Select 'OR' Mtype,Rf_No Billno,Refundreceiptmast.Rfc_Slno Billslno, " & _
                              "To_Char(Refundreceiptmast.Rfd_Date,'dd/MM/yyyy hh12:mi:ss AM') Billdate,Refundreceiptmast.Rfd_Date Bmd_Date, " & _
                              "'Op' Billtype,'Op Bill' Smodule, " & _
                              "Case When Refundreceiptmast.Rfc_Cacr  ='O' Then 'OP-Credit' " & _
                              "When Refundreceiptmast.Rfc_Cacr ='C' Then 'Cash' " & _
                              "When Refundreceiptmast.Rfc_Cacr ='R' Then 'Credit' " & _
                              "When Refundreceiptmast.Rfc_Cacr ='M' Then 'Complimentary' End Paymenttype, " & _
                              "Receiptmast.Pt_No,Sac_Alias,Initcap(Patient.Ptc_Ptname) Ptname, " & _
                              "Refundreceiptmast.Rfn_Netamt Amount,Initcap(Users.Usc_Name) Username, " & _
                              "Initcap((Select Sac_Alias From Salutation Where " & _
                              "Salutation.Sa_Code  = Doctor.Sa_Code) || ' ' || Doctor.Doc_Name ) Docname " & _
                              "From Refundreceiptmast,Receiptmast,Doctor,Users,Patient,Salutation " & _
                              "Where Refundreceiptmast.Rpc_Slno = Receiptmast.Rpc_Slno " & _
                              "And Receiptmast.Do_Code = Doctor.Do_Code " & _
                              "And Receiptmast.Pt_No = Patient.Pt_No " & _
                              "And Receiptmast.Us_Code = Users.Us_Code " & _
                              "And Patient.Sa_Code = Salutation.Sa_Code " & _
                              "And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' " & _
                              "And Receiptmast.Mh_Code = ? " & _
                              "And Refundreceiptmast.Mh_Code = ? " & _
                              "And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' " & _
                              strFilterCondition
                oleDbCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
                oleDbCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))

                If sType = "A" Then
                    strBillType = strBillType & " Union All "
                End If
            End If

            ' Inpatient service entries reach the patient through the admission (Ipadmiss) and
            ' have no net-amount column, so Amount is computed with nulls counted as zero:
            ' quantity 2 at rate 150 with discount 30 gives 2 × 150 − 30 = 270. This branch always
            ' comes last and adds no UNION ALL, and it matches the hospital code on Svc_Mhcode.
            If sType = "S" Or sType = "A" Then
                strFilterCondition = ""
                If Not dicFilter("S") = "" Then
                    strFilterCondition = dicFilter("S")

                    If Strings.Right((strFilterCondition.ToUpper), 4) = " AND" Then
                        strFilterCondition = strFilterCondition.Substring(0, strFilterCondition.Length - 4)
                    End If
                End If

                'Services For IP Patient
                strBillType = strBillType & "Select 'S' Mtype,Svc_No Billno,Sv_Slno Billslno, " & _
                              "To_Char(Patservice.Svd_Date,'dd/MM/yyyy hh12:mi:ss AM') Billdate,Patservice.Svd_Date Bmd_Date, " & _
                              "'Ip' Billtype,'Service Entry' Smodule, " & _
                              "'InPatient' Paymenttype, " & _
                              "Patient.Pt_No,Sac_Alias,Initcap(Patient.Ptc_Ptname) Ptname, " & _
                              "(Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0) - Nvl(Svn_Disamt,0)) Amount,Initcap(Users.Usc_Name) Username, " & _
                              "Initcap((Select Sac_Alias From Salutation Where " & _
                              "Salutation.Sa_Code  = Doctor.Sa_Code) || ' ' || Doctor.Doc_Name ) Docname " & _
                              "From Patservice,Ipadmiss,Patient,Doctor,Users,Salutation " & _
                              "Where Patservice.Ip_No = Ipadmiss.Ip_No " & _
                              "And Ipadmiss.Pt_No = Patient.Pt_No " & _
                              "And Patient.Sa_Code = Salutation.Sa_Code " & _
                              "And Patservice.Do_Code = Doctor.Do_Code " & _
                              "And Patservice.Us_Code = Users.Us_Code " & _
                              "And Patservice.Svc_Mhcode = ? " & _
                              "And Nvl(Patservice.Svc_Cancel,'N') = 'N' " & _
                              strFilterCondition
                oleDbCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))

            End If

            Dim strQuery As String

            ' Both arms wrap the assembled SELECTs in the same outer query. It restores the common
            ' column list and sorts on the raw Bmd_Date, newest first; sorting the dd/MM/yyyy text
            ' in Billdate would order rows by day of month instead.
            If sType = "A" Then
                strQuery = "Select Mtype,Billno,Billslno,Billdate,Bmd_Date,Billtype,Smodule,Paymenttype, Pt_No,Sac_Alias,Ptname,Amount,Username,Docname From ( " & _
                            strBillType & "  ) Order By Bmd_Date Desc"
            Else
                strQuery = "Select Mtype,Billno,Billslno,Billdate,Bmd_Date,Billtype,Smodule,Paymenttype, Pt_No,Sac_Alias,Ptname,Amount,Username,Docname From ( " & _
                            strBillType & "  ) Order By Bmd_Date Desc"
            End If

            oleDbCommand.CommandText = strQuery
            ' DataTable.Load reads every row before the reader is disposed, so the table stays
            ' usable after the connection closes.
            Using reader As OleDbDataReader = oleDbCommand.ExecuteReader()
                dataTable.Load(reader)
            End Using
            oleDbConnection.Close()


            Return dataTable

        Catch ex As Exception

            ' The log entry names the class, the method and the current request's RawUrl, so this
            ' step needs a live HttpContext.
            Call appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table on any failure, including a bad sType
            ' or a missing filter key, and must check for it.
            Return Nothing

        Finally
            ' Runs on both paths, so the connection is also released when an exception skipped the
            ' Close above.
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

End Class
