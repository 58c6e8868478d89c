' Reads and updates the insurance and diagnosis data for e-claim resubmission, using an OleDb
' connection opened from AppSettings for each call. Five methods read one table from a bill or
' visit: the inpatient approval code, the diagnosis lines (two methods build identical queries),
' the discharge or consultation key, and the ICD category of a code.
' AddInsuranceAndDiaganosisDetails writes the policy, claim and approval values inside one
' transaction and commits only when the admission or bill row is found. The class field
' sClinicalUser is reset from Ac.GetClinicalUser on every call. Reads log a failure and return
' Nothing; the write logs and rethrows.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data

Imports System.Data.SqlTypes
Imports System.Web



Imports System.IO
Imports System.Configuration
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.HttpContext
Imports System.Data.OleDb
Imports System.Web.Mail

Partial Public Class EclaimResubmissionDAL

#Region "Class level variables"



#End Region

#Region "Implementing MEthods"

    ''' <summary>
    ''' Looks up Ipc_Inspprovalcode in Ipadmiss for one admission and bill. Nothing means the read
    ''' failed, while an empty table means no row matched.
    ''' </summary>
    Public Function GetInspprovalcode(ByVal _dto As Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto) As DataTable
        Dim Ac As New AppSettings
        Dim OdbCmd As New OleDb.OleDbCommand
        Dim OdbCon As New OleDb.OleDbConnection
        Dim OdoDt As New DataTable
        Dim sSql As String
        Dim sCentral As String
        Dim sMulti As String
        sSql = ""
        sCentral = ""
        sMulti = ""
        sMulti = ConfigurationManager.AppSettings.Item("Multi")
        If IsNothing(sMulti) Then
            sMulti = "N"
        End If
        Try
            sClinicalUser = Ac.GetClinicalUser()
            OdbCon.ConnectionString = Ac.GetConnectionString
            OdbCon.Open()
            OdbCmd.Connection = OdbCon

            ' The session flag "CentralHospital" decides whether the rows must also be filtered to
            ' the current hospital code.
            sCentral = System.Web.HttpContext.Current.Session("CentralHospital")
            sSql = "Select Ipc_Inspprovalcode From Ipadmiss Where Ip_No = ? And Dmc_Slno = ?"
            ' OleDb binds "?" markers by position, not by name, so these calls must stay in the
            ' same order as the markers in sSql. A Nothing Ipno or sBillno is bound as an empty
            ' string.
            OdbCmd.Parameters.AddWithValue("Ip_No", If(_dto.Ipno, String.Empty))
            OdbCmd.Parameters.AddWithValue("Dmc_Slno", If(_dto.sBillno, String.Empty))
            ' With a central hospital the third marker is appended, and its value comes from the
            ' session "hoCode"; Convert.ToString turns a missing session entry into an empty
            ' string.
            If sCentral = "Y" Then
                sSql = sSql & " and IPC_MHCODE=? "
                OdbCmd.Parameters.AddWithValue("IPC_MHCODE", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
            End If
            OdbCmd.Connection = OdbCon
            OdbCmd.CommandText = sSql
            Using OdbDtr = OdbCmd.ExecuteReader()

                OdoDt.Load(OdbDtr)
            End Using

            ' Closes the connection before returning. The Finally block then disposes the command
            ' and the connection on both paths.
            OdbCon.Close()

            Return OdoDt

        Catch ex As Exception

            ' Every method here logs failures the same way: the class and method names, the
            ' exception message and the raw request URL of the current HTTP request are saved
            ' through Ac.SaveTextToFile.
            Ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                 " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OdbCmd.Dispose()
            OdbCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the diagnosis lines of a bill, one row per ICD code. PrimKey, It_Code, Itc_Desc,
    ''' Icc_Desc, Icd_Code, the decoded Primary and Odn_Report labels, the raw PrinCode and
    ''' FinalCode, a constant ItemSelect of 'Y' and Orgicd_Code, which repeats Icd_Code. Which table
    ''' is read depends on Modules and Diaslno.
    ''' </summary>
    Public Function GetDiagnosisData(ByVal _dto As Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto) As DataTable
        Dim Ac As New AppSettings
        Dim OdbCmd As New OleDb.OleDbCommand
        Dim OdbCon As New OleDb.OleDbConnection
        Dim OdoDt As New DataTable
        Dim sSql As String
        Dim sCentral As String
        sSql = ""
        sCentral = ""
        Try
            sClinicalUser = Ac.GetClinicalUser()
            OdbCon.ConnectionString = Ac.GetConnectionString
            OdbCon.Open()
            ' The clinical-user prefix is also written back into the caller's dto, so the caller
            ' sees ClinicUsid after this call.
            _dto.ClinicUsid = sClinicalUser

            If _dto.Modules = "IPC" Then
                ' The literal string "&nbsp;" in Diaslno counts as no number. For IPC this leaves
                ' sSql empty, and the method returns an empty table with no columns.
                If Not _dto.Diaslno = "&nbsp;" Then
                    ' Inpatient diagnoses come from Discharge_Diagnosis, with the prefix put in
                    ' front of the table name and no separator. The (+) is an Oracle outer join,
                    ' so a diagnosis without a category still returns, with null category columns.
                    ' Decode maps Primary 1 to 'Prinicipal' and any other value to 'Secondary',
                    ' and Odn_Report 2 to 'Final' and any other value to 'Provisional'.
                    sSql = "Select Ds_Slno PrimKey,Trim(Icdscategory.It_Code) It_Code,Itc_Desc,Icc_Desc,Icd_Code, Decode(Primary,1,'Prinicipal','Secondary') Primary, Decode(Odn_Report,2,'Final','Provisional') Odn_Report, Primary PrinCode,Odn_Report FinalCode,'Y' ItemSelect," _
                          + "Icd_Code Orgicd_Code From " & _dto.ClinicUsid & "Discharge_Diagnosis Discharge,Icdscategory,Icdscodes Where Trim(Discharge.Dgcat_Code) = Trim(Icdscategory.It_Code(+)) And Trim(Discharge.Icd_Code) = Trim(Icdscodes.Ic_Code) And Discharge.Ipno = '" & Replace(_dto.Diaslno, "'", "''") & "'"
                End If

            Else
                If Not _dto.Diaslno = "&nbsp;" Then
                    ' For outpatient-type modules with a visit number, diagnoses are limited to
                    ' the doctors whose Do_Code appears in Vw_Billsdetails for this module and
                    ' bill. Each value is put in quotes with its single quotes doubled.
                    sSql = "Select Opn_Key PrimKey,Trim(Icdscategory.It_Code) It_Code,Itc_Desc,Icc_Desc,Icd_Code, Decode(Primary,1,'Prinicipal','Secondary') Primary, Decode(Odn_Report,2,'Final','Provisional') Odn_Report, Primary PrinCode,Odn_Report FinalCode,'Y' ItemSelect," _
                           + "Icd_Code Orgicd_Code From " & _dto.ClinicUsid & "Opdiagnosis Opdiagnosis,Icdscategory,Icdscodes Where Trim(Opdiagnosis.Dgcat_Code) = Trim(Icdscategory.It_Code(+)) And Trim(Opdiagnosis.Icd_Code) = Trim(Icdscodes.Ic_Code) And Vsc_Slno = '" & Replace(_dto.Diaslno, "'", "''") & "' And Do_Code In " & _
                           "(Select Do_Code From Vw_Billsdetails Where Module = '" & Replace(_dto.Modules, "'", "''") & "' And Moduleno = '" & Replace(_dto.sBillno, "'", "''") & "')"
                Else
                    ' Without a visit number, the diagnoses stored on the bill itself in
                    ' Opbilldiagnosis are read. PrimKey is then null, and the category is joined
                    ' through the ICD code's own It_Code.
                    sSql = "Select Null PrimKey,Trim(Icdscategory.It_Code) It_Code,Itc_Desc,Icc_Desc,Icd_Code, Decode(Odn_Principal,1,'Prinicipal','Secondary') Primary, Decode(Odn_Report,2,'Final','Provisional') Odn_Report, Odn_Principal PrinCode,Odn_Report FinalCode,'Y' ItemSelect," _
                             + "Icd_Code Orgicd_Code From Opbilldiagnosis,Icdscategory,Icdscodes Where Trim(Icdscodes.It_Code) = Trim(Icdscategory.It_Code (+)) And Trim(Opbilldiagnosis.Icd_Code) = Trim(Icdscodes.Ic_Code) And Modules = '" & Replace(_dto.Modules, "'", "''") & "' And Moduleslno = '" & Replace(_dto.sBillno, "'", "''") & "'"
                End If
            End If
            ' The query runs only when a branch above set sSql.
            If Not sSql = "" Then
                OdbCmd.Connection = OdbCon
                OdbCmd.CommandText = sSql
                Using OdbDtr = OdbCmd.ExecuteReader()

                    OdoDt.Load(OdbDtr)
                End Using
            End If

            OdbCon.Close()

            Return OdoDt

        Catch ex As Exception

            Ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                 " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OdbCmd.Dispose()
            OdbCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Builds the same three queries as GetDiagnosisData, under the same conditions, so it returns
    ''' tables of the same shape and sets _dto.ClinicUsid in the same way.
    ''' </summary>
    Public Function GetEjadadet(ByVal _dto As Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto) As DataTable
        Dim Ac As New AppSettings
        Dim OdbCmd As New OleDb.OleDbCommand
        Dim OdbCon As New OleDb.OleDbConnection
        Dim OdoDt As New DataTable
        Dim sSql As String
        Dim sCentral As String
        sSql = ""
        sCentral = ""
        Try
            sClinicalUser = Ac.GetClinicalUser()
            OdbCon.ConnectionString = Ac.GetConnectionString
            OdbCon.Open()
            _dto.ClinicUsid = sClinicalUser

            If _dto.Modules = "IPC" Then
                If Not _dto.Diaslno = "&nbsp;" Then
                    sSql = "Select Ds_Slno PrimKey,Trim(Icdscategory.It_Code) It_Code,Itc_Desc,Icc_Desc,Icd_Code, Decode(Primary,1,'Prinicipal','Secondary') Primary, Decode(Odn_Report,2,'Final','Provisional') Odn_Report, Primary PrinCode,Odn_Report FinalCode,'Y' ItemSelect," _
                          + "Icd_Code Orgicd_Code From " & _dto.ClinicUsid & "Discharge_Diagnosis Discharge,Icdscategory,Icdscodes Where Trim(Discharge.Dgcat_Code) = Trim(Icdscategory.It_Code(+)) And Trim(Discharge.Icd_Code) = Trim(Icdscodes.Ic_Code) And Discharge.Ipno = '" & Replace(_dto.Diaslno, "'", "''") & "'"
                End If

            Else
                If Not _dto.Diaslno = "&nbsp;" Then
                    sSql = "Select Opn_Key PrimKey,Trim(Icdscategory.It_Code) It_Code,Itc_Desc,Icc_Desc,Icd_Code, Decode(Primary,1,'Prinicipal','Secondary') Primary, Decode(Odn_Report,2,'Final','Provisional') Odn_Report, Primary PrinCode,Odn_Report FinalCode,'Y' ItemSelect," _
                           + "Icd_Code Orgicd_Code From " & _dto.ClinicUsid & "Opdiagnosis Opdiagnosis,Icdscategory,Icdscodes Where Trim(Opdiagnosis.Dgcat_Code) = Trim(Icdscategory.It_Code(+)) And Trim(Opdiagnosis.Icd_Code) = Trim(Icdscodes.Ic_Code) And Vsc_Slno = '" & Replace(_dto.Diaslno, "'", "''") & "' And Do_Code In " & _
                           "(Select Do_Code From Vw_Billsdetails Where Module = '" & Replace(_dto.Modules, "'", "''") & "' And Moduleno = '" & Replace(_dto.sBillno, "'", "''") & "')"
                Else
                    sSql = "Select Null PrimKey,Trim(Icdscategory.It_Code) It_Code,Itc_Desc,Icc_Desc,Icd_Code, Decode(Odn_Principal,1,'Prinicipal','Secondary') Primary, Decode(Odn_Report,2,'Final','Provisional') Odn_Report, Odn_Principal PrinCode,Odn_Report FinalCode,'Y' ItemSelect," _
                               + "Icd_Code Orgicd_Code From Opbilldiagnosis,Icdscategory,Icdscodes Where Trim(Icdscodes.It_Code) = Trim(Icdscategory.It_Code (+)) And Trim(Opbilldiagnosis.Icd_Code) = Trim(Icdscodes.Ic_Code) And Modules = '" & Replace(_dto.Modules, "'", "''") & "' And Moduleslno = '" & Replace(_dto.sBillno, "'", "''") & "'"
                End If
            End If
            If Not sSql = "" Then
                OdbCmd.Connection = OdbCon
                OdbCmd.CommandText = sSql
                Using OdbDtr = OdbCmd.ExecuteReader()

                    OdoDt.Load(OdbDtr)
                End Using
            End If

            OdbCon.Close()

            Return OdoDt

        Catch ex As Exception

            Ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                 " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OdbCmd.Dispose()
            OdbCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the key column that GetDiagnosisData exposes as PrimKey: Ds_Slno of the discharge
    ''' summary for IPC, or Opn_Key of the outpatient consultation otherwise. A Diaslno of
    ''' "&amp;nbsp;" runs no query and yields an empty table.
    ''' </summary>
    Public Function GetPrimaryKey(ByVal _dto As Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto) As DataTable
        Dim Ac As New AppSettings
        Dim OdbCmd As New OleDb.OleDbCommand
        Dim OdbCon As New OleDb.OleDbConnection
        Dim OdoDt As New DataTable
        Dim sSql As String
        Dim sCentral As String
        sSql = ""
        sCentral = ""
        Try
            sClinicalUser = Ac.GetClinicalUser()
            OdbCon.ConnectionString = Ac.GetConnectionString
            OdbCon.Open()
            If _dto.Modules = "IPC" Then
                If Not _dto.Diaslno = "&nbsp;" Then
                    ' Both tables carry the sClinicalUser prefix, which is put in front of the
                    ' table name with no separator.
                    sSql = "Select Ds_Slno From " & sClinicalUser & "Dischargesummary Where Ip_No = '" & Replace(_dto.Diaslno, "'", "''") & "'"
                End If
            Else
                If Not _dto.Diaslno = "&nbsp;" Then
                    ' The consultation must belong both to the visit in Diaslno and to a doctor
                    ' listed in Vw_Billsdetails for this module and bill. A visit with two
                    ' matching doctors returns two keys.
                    sSql = "Select Opn_Key From " & sClinicalUser & "Oppatientconsult Where Do_Code In (Select Do_Code From Vw_Billsdetails Where Module = '" & Replace(_dto.Modules, "'", "''") & "' And Moduleno = '" & Replace(_dto.sBillno, "'", "''") & "') And Vsc_Slno = '" & Replace(_dto.Diaslno, "'", "''") & "'"
                End If
            End If
            If Not sSql = "" Then
                OdbCmd.Connection = OdbCon
                OdbCmd.CommandText = sSql
                Using OdbDtr = OdbCmd.ExecuteReader()

                    OdoDt.Load(OdbDtr)
                End Using
            End If
            OdbCon.Close()

            Return OdoDt

        Catch ex As Exception

            Ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                 " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OdbCmd.Dispose()
            OdbCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the code and Initcap description of the category for one ICD code. The table has
    ''' zero rows when the code is unknown.
    ''' </summary>
    Public Function GetIcCategoryDetails(ByVal _dto As Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto) As DataTable
        Dim Ac As New AppSettings
        Dim OdbCmd As New OleDb.OleDbCommand
        Dim OdbCon As New OleDb.OleDbConnection
        Dim OdoDt As New DataTable
        Dim sSql As String
        Dim sCentral As String
        sSql = ""
        sCentral = ""
        Try
            sClinicalUser = Ac.GetClinicalUser()
            OdbCon.ConnectionString = Ac.GetConnectionString
            OdbCon.Open()

            ' Only Ic_Code is trimmed in the comparison, so IcCode must be passed without padding.
            ' For example, " A01" would not match a stored "A01".
            sSql = "Select It_Code,Initcap(Itc_Desc) Itc_Desc From Icdscategory Where It_Code In (Select It_Code From Icdscodes Where Trim(Ic_Code) = '" & Replace(_dto.IcCode, "'", "''") & "')"

            OdbCmd.Connection = OdbCon
            OdbCmd.CommandText = sSql
            Using OdbDtr = OdbCmd.ExecuteReader()

                OdoDt.Load(OdbDtr)

            End Using

            OdbCon.Close()

            Return OdoDt

        Catch ex As Exception

            Ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                 " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OdbCmd.Dispose()
            OdbCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Saves the policy, member and claim values, plus the approval code where the module has one,
    ''' in a single transaction. It returns True after a commit and False after a rollback when the
    ''' admission or bill row is missing. Failures are logged and rethrown wrapped in a new
    ''' exception.
    ''' </summary>
    Public Function AddInsuranceAndDiaganosisDetails(ByVal _dto As Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto) As Boolean
        Dim Ac As New AppSettings
        Dim OdbCmd As New OleDb.OleDbCommand
        Dim OdbTrans As OleDb.OleDbTransaction
        Dim OdbCon As New OleDb.OleDbConnection
        Dim OdoDt As New DataTable
        Dim bIsRowModified, bRecordExists As Boolean
        Dim odsPatients As New DataSet
        Dim sSql As String
        sSql = ""

        Try
            OdbCon.ConnectionString = Ac.GetConnectionString
            OdbCon.Open()
            sClinicalUser = Ac.GetClinicalUser
            OdbCmd.Connection = OdbCon
            ' Every statement below runs on this command with this transaction attached, so a
            ' rollback undoes all the updates together.
            OdbTrans = OdbCon.BeginTransaction
            OdbCmd.Transaction = OdbTrans

            ' In VB, a Nothing string equals "", so a missing Insslno also skips the insurance
            ' update.
            If Not _dto.Insslno = "" Then
                sSql = "Update Patinsurance" _
                    & " Set Ins_Policyno = '" & Replace(_dto.PolicyNo, "'", "''") & "', Inc_Memberid = '" & Replace(_dto.CardNo, "'", "''") & "'" _
                    & " Where Ins_Slno = '" & Replace(_dto.Insslno, "'", "''") & "'"

                OdbCmd.CommandText = sSql
                OdbCmd.ExecuteNonQuery()
            End If

            ' Only OPC, IPC and PBL update a bill table. Any other module changes only the
            ' insurance row.
            If _dto.Modules = "OPC" Then
                sSql = "Update Opbillmast Set Opc_Insclame = '" & Replace(_dto.Calimno, "'", "''") & "', Ins_Opapprovalcode = '" & Replace(_dto.Approv, "'", "''") & "' Where Opc_Slno = '" & Replace(_dto.Slno, "'", "''") & "'"
                OdbCmd.CommandText = sSql
                OdbCmd.ExecuteNonQuery()
            ElseIf _dto.Modules = "IPC" Then
                sSql = "Update Disbillmast Set Dmc_Insclaim = '" & Replace(_dto.Calimno, "'", "''") & "' Where Dmc_Slno = '" & Replace(_dto.Slno, "'", "''") & "'"
                OdbCmd.CommandText = sSql
                OdbCmd.ExecuteNonQuery()
                ' The IPC approval code is stored on the admission row, keyed by the admission
                ' number in VscSlno and by the bill number. Without VscSlno it is not saved.
                If Not _dto.VscSlno = "" Then
                    sSql = "Update Ipadmiss Set Ipc_Inspprovalcode = '" & Replace(_dto.Approv, "'", "''") & "' Where Ip_No = '" & Replace(_dto.VscSlno, "'", "''") & "' And Dmc_Slno = '" & Replace(_dto.Slno, "'", "''") & "'"
                    OdbCmd.CommandText = sSql
                    OdbCmd.ExecuteNonQuery()
                End If
            ElseIf _dto.Modules = "PBL" Then
                sSql = "Update Pbillmast Set Bmc_Insclame = '" & Replace(_dto.Calimno, "'", "''") & "', Ins_Phapprovalcode = '" & Replace(_dto.Approv, "'", "''") & "' Where Bmc_Slno = '" & Replace(_dto.Slno, "'", "''") & "'"
                OdbCmd.CommandText = sSql
                OdbCmd.ExecuteNonQuery()
            End If
            ' The existence check runs for every IPC save, and for other modules only when VscSlno
            ' is not "&nbsp;". Trim turns a Nothing VscSlno into "", which does not equal
            ' "&nbsp;", so a Nothing value still runs the check. For example, OPC with "&nbsp;"
            ' commits without checking, while OPC with "V1" checks the bill.
            If _dto.Modules = "IPC" Or Not Trim(_dto.VscSlno) = "&nbsp;" Then

                If _dto.Modules = "IPC" Then
                    sSql = "Select Do_Code,Ipd_Date,Ipd_Disc,Ipc_Status,Ptn_Yearage,Ptn_Monthage,Ptn_Dayage From Ipadmiss Where Ip_No = '" & Replace(_dto.VscSlno, "'", "''") & "'"
                Else
                    ' For non-IPC modules the check looks up the bill number Slno in
                    ' Vw_Billsdetails, and VscSlno is not used.
                    sSql = "Select Do_Code,Vsd_Date,Yage,Mage,Dage From Vw_Billsdetails Where Module = '" & Replace(_dto.Modules, "'", "''") & "' And Moduleno = '" & Replace(_dto.Slno, "'", "''") & "'"
                End If

                OdbCmd.CommandText = sSql
                Using OdbDtr = OdbCmd.ExecuteReader()

                    OdoDt.Load(OdbDtr)

                End Using

                ' Only the row count matters here. With zero rows, the updates already run are
                ' rolled back and False is returned.
                bRecordExists = OdoDt.Rows.Count > 0
                If bRecordExists = False Then
                    OdbTrans.Rollback()
                    Return False
                End If
            End If

            OdbTrans.Commit()
            OdbCon.Close()
            Return True
        Catch ex As Exception

            Ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                 " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The exception message is fixed text and does not name this method. The original
            ' exception stays available as InnerException.
            Throw New Exception("Failed to Save Patient SavePatientRegistration", ex)
        Finally
            OdbCmd.Dispose()
            OdbCon.Dispose()
        End Try
    End Function

#End Region

End Class
