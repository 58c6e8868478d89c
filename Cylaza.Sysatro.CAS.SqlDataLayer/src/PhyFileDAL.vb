' Reads the physical-file category master and records a printed insurance document for a patient.
' Both read methods query PHYCATEGORYMAST under a prefix from AppSettings.GetClinicalUser, which
' each method writes to the shared sClinicalUser field right after opening its connection, so no
' earlier call is needed. SaveInsDocDetl works inside one transaction: it reads the claim id code,
' takes the next PDN_SLNO under a table lock, inserts the document row and marks the visit. Errors
' are logged through SaveTextToFile and end as Nothing or False.
Imports Cylaza.Sysatro.CAS.BusinessLayer
Imports System.Web
Imports System.Data.OleDb
Public Class PhyFileDAL
    ''' <summary>
    ''' This prefix is placed directly before table names with nothing added between them, so it
    ''' must already include any separator; an empty value leaves the table name unqualified.
    ''' </summary>
    Private sClinicalUser As String = ""
    ''' <summary>
    ''' Only sStatus "Y" limits the result to active categories; any other value returns every
    ''' status. slno 0 and an empty TypeName apply no filter. TypeName takes precedence over Type,
    ''' and Type alone limits PCC_TYPE to 'R'.
    ''' </summary>
    Public Function GetPhyFileCategory(Optional ByVal sStatus As String = "Y", Optional ByVal sPatientNo As String = "", Optional ByVal slno As Integer = 0, Optional ByVal countwiseorder As Boolean = False, Optional ByVal Type As Boolean = False, Optional ByVal TypeName As String = "") As DataTable
        Dim objAppSettings As New AppSettings()
        Dim cnAppDB As New OleDbConnection
        Dim cmdAppDB As New OleDbCommand
        Dim dtTbl As New DataTable
        Dim sSql As String = ""
        Dim sOrderBy As String = ""
        '-----------------------------------------------------------------------------
        ' Purpose: Get PHYSICAL FILE CATEGORY details.
        ' Accepts: Status 
        '-----------------------------------------------------------------------------
        Try
            cnAppDB.ConnectionString = objAppSettings.GetConnectionString
            cnAppDB.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmdAppDB.Connection = cnAppDB

            sSql = " SELECT A.PHY_SLNO SlNo, A.PHY_DESC Name,"
            sSql = sSql & " A.PHY_STATUS Status, A.RANK Rank "
            If sPatientNo <> "" Then
                sSql = sSql & ", Nvl( B.COUNT,0) COUNT "
            End If
            sSql = sSql & "FROM " + sClinicalUser + "PHYCATEGORYMAST A"

            If sPatientNo <> "" Then
                ' Given a patient number, a grouped subquery counts that patient's PATIENTFILES
                ' for each category; the (+) outer join keeps categories with no files, and Nvl
                ' reports their count as 0.
                sSql = sSql + ",(  select  count(C.PHY_SLNO ) COUNT,C.PHY_SLNO "
                sSql = sSql & "FROM PATIENTFILES C "
                sSql = sSql + "Where C.PT_NO = ? "
                ' Values are added in the same order their placeholders are appended: patient
                ' number, then slno, then TypeName, which is the positional order OleDb needs.
                cmdAppDB.Parameters.AddWithValue("?", sPatientNo)
                sSql = sSql & "GROUP BY(C.PHY_SLNO))  B"
            End If
            sSql = sSql & " WHERE 1=1 "

            If sStatus = "Y" Then
                sSql = sSql & " AND NVL(PHY_STATUS,'N')='Y' "
            End If
            If sPatientNo <> "" Then
                sSql = sSql & " AND A.PHY_SLNO=B.PHY_SLNO(+)  "
            End If
            If slno <> 0 Then
                sSql = sSql + " AND A.PHY_SLNO=? "
                cmdAppDB.Parameters.AddWithValue("?", slno)
            End If
            If TypeName <> "" Then
                sSql = sSql + " AND PCC_TYPE=?"
                cmdAppDB.Parameters.AddWithValue("?", TypeName)
            ElseIf Type = True Then
                sSql = sSql & " AND PCC_TYPE='R' "
            End If
            If countwiseorder Then
                ' Ordering by count puts the patient's most-used categories first; for example,
                ' counts 5, 0 and 2 sort as 5, 2, 0, with Rank and then name breaking ties.
                sSql = sSql & " ORDER BY COUNT desc,RANK,PHY_DESC ASC "
            Else
                sSql = sSql & " ORDER BY RANK,PHY_DESC ASC "
            End If
            cmdAppDB.CommandText = sSql

            Using dataReader1 As OleDbDataReader = cmdAppDB.ExecuteReader()
                dtTbl.Load(dataReader1)
            End Using

            cnAppDB.Close()
            Return dtTbl
        Catch oExce As Exception

            With objAppSettings

                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & oExce.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oExce, "", "")

            End With
            Return Nothing
        Finally
            cmdAppDB.Dispose()
            cnAppDB.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns the category name in Initcap form and trimmed; for example, "  x-ray films " becomes
    ''' "X-Ray Films". With sStatus "Y", inactive categories are not matched.
    ''' </summary>
    Public Function GetPhyFolderName(ByVal slno As Integer, Optional ByVal sStatus As String = "Y") As String
        Dim objAppSettings As New AppSettings()
        Dim cnAppDB As New OleDbConnection
        Dim cmdAppDB As New OleDbCommand
        Dim sSql As String = ""
        Dim sFolderName, sReturnValue As String
        '-----------------------------------------------------------------------------
        ' Purpose: Get physical file category folder name.
        ' Accepts: Category Slno
        '-----------------------------------------------------------------------------
        sFolderName = ""
        Try
            cnAppDB.ConnectionString = objAppSettings.GetConnectionString()
            cnAppDB.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmdAppDB.Connection = cnAppDB

            sSql = "  SELECT Initcap(PHY_DESC) Name"
            sSql = sSql + "    FROM " + sClinicalUser + "PHYCATEGORYMAST "
            sSql = sSql + "  WHERE PHY_SLNO=? "
            cmdAppDB.Parameters.AddWithValue("?", slno)
            If sStatus = "Y" Then
                sSql = sSql + "    And NVL(PHY_STATUS,'N')='Y' "
            End If
            cmdAppDB.CommandText = sSql
            ' Appending an empty string turns a Nothing result into "", so an unknown or inactive
            ' slno returns an empty string; Nothing comes back only from the catch path.
            sFolderName = cmdAppDB.ExecuteScalar & ""
            cnAppDB.Close()
            sReturnValue = sFolderName.Trim
            Return sReturnValue
        Catch oExce As Exception

            With objAppSettings

                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & oExce.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oExce, "", "")

            End With
            Return Nothing
        Finally
            cmdAppDB.Dispose()
            cnAppDB.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True only after the commit; if any step throws, the commit is never reached and the
    ''' method returns False.
    ''' </summary>
    Public Function SaveInsDocDetl(ByVal ptno As String, ByVal OPIP As String, ByVal FileName As String, ByVal do_code As String, Optional ByVal VscSlno As String = "", Optional ByVal IpNo As String = "") As Boolean
        '-----------------------------------------------------------------------------
        ' Purpose: Save the Insurance Document Printed.
        ' Accepts: Ptno , OPIP , FileName , Do_code 
        ' Returns: True or False based on execution 
        '-----------------------------------------------------------------------------
        Dim objAppSettings As New AppSettings()
        Dim dtTbl As New DataTable
        Dim cnAppDB As New OleDbConnection
        Dim cmdAppDB As New OleDbCommand
        Dim sSql As String = ""
        Dim sClmID As String = ""
        Dim slnohead As Long
        Dim trnAppDB As OleDbTransaction
        Try
            cnAppDB.ConnectionString = objAppSettings.GetConnectionString()
            cnAppDB.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmdAppDB.Connection = cnAppDB
            sSql = "SELECT INC_CLAIMIDCODE from INSURANCEPARAM where MH_CODE=?"
            cmdAppDB.CommandText = sSql
            ' The claim id code is read for the session's HoCode before the transaction starts;
            ' with no INSURANCEPARAM row, an empty string is stored as ID_CODE.
            cmdAppDB.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            Using dataReader1 As OleDbDataReader = cmdAppDB.ExecuteReader()
                dtTbl.Load(dataReader1)
            End Using

            'get the claim id code
            sClmID = ""
            If dtTbl.Rows.Count > 0 Then
                sClmID = dtTbl.Rows(0)("INC_CLAIMIDCODE").ToString()

            End If
            ' Reset removes both the columns and the rows, so the SLNO query below loads into a
            ' fresh schema and Rows(0) refers to its result.
            dtTbl.Reset()

            trnAppDB = cnAppDB.BeginTransaction()
            cmdAppDB.Transaction = trnAppDB
            cmdAppDB.Parameters.Clear()
            ' The exclusive lock lasts until commit, so no other session can insert between
            ' reading MAX(PDN_SLNO) and inserting, and two callers cannot get the same number.
            cmdAppDB.CommandText = "LOCK TABLE PATDOCUMENTDETL IN EXCLUSIVE MODE"
            cmdAppDB.ExecuteNonQuery()

            sSql = "SELECT MAX(PDN_SLNO)+1 SLNO FROM PATDOCUMENTDETL"
            cmdAppDB.CommandText = sSql
            cmdAppDB.Parameters.Clear()
            Using dataReader1 As OleDbDataReader = cmdAppDB.ExecuteReader()
                dtTbl.Load(dataReader1)
            End Using
            ' MAX over an empty table is null, so the first row gets 1; otherwise a maximum of 41
            ' gives 42.
            slnohead = IIf(IsDBNull(dtTbl.Rows(0)("SLNO")), 1, dtTbl.Rows(0)("SLNO"))

            sSql = " INSERT"
            sSql = sSql + " INTO "
            sSql = sSql + " PATDOCUMENTDETL("
            sSql = sSql + "     PT_NO,"

            ' Only the exact value "OP" stores VscSlno in VSC_SLNO; any other OPIP value stores
            ' IpNo in IP_NO.
            If OPIP = "OP" Then
                sSql = sSql + "     VSC_SLNO,"
            Else
                sSql = sSql + "     IP_NO,"
            End If

            sSql = sSql + "     PDD_DATE,"
            sSql = sSql + "     PTC_FILENAME,"
            sSql = sSql + "     ID_CODE,PDN_SLNO,MH_CODE)"
            sSql = sSql + " VALUES("
            sSql = sSql + " ?,"
            ' Values follow the placeholder order: ptno, visit or IP number, FileName, claim id,
            ' slno, then HoCode; PDD_DATE takes SYSDATE directly.
            cmdAppDB.Parameters.AddWithValue("?", If(ptno, ""))

            If OPIP = "OP" Then
                sSql = sSql + " ?,"
                cmdAppDB.Parameters.AddWithValue("?", If(VscSlno, ""))
            Else
                sSql = sSql + " ?,"
                cmdAppDB.Parameters.AddWithValue("?", If(IpNo, ""))
            End If
            sSql = sSql + " SYSDATE,"
            sSql = sSql + " ?,"
            cmdAppDB.Parameters.AddWithValue("?", If(FileName, ""))
            sSql = sSql + " ?,"
            cmdAppDB.Parameters.AddWithValue("?", sClmID)
            sSql = sSql + " ?, ?)"
            cmdAppDB.Parameters.AddWithValue("?", slnohead)
            cmdAppDB.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))

            cmdAppDB.CommandText = sSql
            cmdAppDB.ExecuteNonQuery()

            ' The visit update runs for both OP and IP calls; if no row matches VscSlno, ptno and
            ' do_code, nothing changes, yet the method still commits and returns True.
            sSql = "update visitdetl set vsc_insclaimform ='Y' where "
            sSql = sSql + " vsc_slno = ?"
            sSql = sSql + " AND pt_no = ?"
            sSql = sSql + " AND do_code = ?"
            cmdAppDB.Parameters.Clear()
            cmdAppDB.Parameters.AddWithValue("?", If(VscSlno, ""))
            cmdAppDB.Parameters.AddWithValue("?", If(ptno, ""))
            cmdAppDB.Parameters.AddWithValue("?", If(do_code, ""))

            cmdAppDB.CommandText = sSql
            cmdAppDB.ExecuteNonQuery()
            trnAppDB.Commit()
            cnAppDB.Close()
            Return True

        Catch oExce As Exception

            With objAppSettings

                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & oExce.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oExce, "", "")

            End With
            Return False
        Finally

            cmdAppDB.Dispose()
            cnAppDB.Dispose()
        End Try
    End Function
End Class
