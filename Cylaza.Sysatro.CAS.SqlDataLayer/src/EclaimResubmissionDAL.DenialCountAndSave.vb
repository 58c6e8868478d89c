' Reads and updates e-claim denial and remittance rows over OleDb for claim resubmission. Every
' method opens its own connection from the AppSettings connection string and reads CentralHospital
' from the web session. When that flag is "Y", it appends an mh_code filter bound to the session
' hoCode. Parameters are positional "?" placeholders, so the order of AddWithValue calls must
' match their order in the final SQL text. Failures are logged through SaveTextToFile and returned
' as Nothing or False rather than rethrown.
Imports System
Imports Cylaza.Sysatro.CAS.Core 
Imports System.Data.OleDb
Imports System.Configuration
Imports System.IO
Imports System.IO.File
Imports System.Data
Imports System.Web
Partial Public Class EclaimResubmissionDAL

#Region " Get Reviewbilllist Count "
    ''' <summary>
    ''' Counts denial lines joined to their denial-code master for one remittance number and bill
    ''' serial, limited to lines with status 'Y', savestatus 'Y' and a bill date inside the From/To
    ''' range. It returns a one-row table whose count column is named strcount.
    ''' </summary>
    Public Function GetEclaimdenialCount(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        dt = New DataTable
        Dim sQuery As String = ""
        Dim sBillType As String = ""
        Dim centralhospital As String
        centralhospital = ""
        Dim multi As String = ConfigurationManager.AppSettings("Multi")
        If IsNothing(multi) Then
            multi = "N"
        End If
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            con.ConnectionString = ObjAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            centralhospital = HttpContext.Current.Session("CentralHospital")
            ' When GenerateBill is False, only lines whose genstatus is still null are counted.
            ' Otherwise lines are counted whatever their genstatus.
            If _dto.GenerateBill = False Then
                sQuery = "Select count(*) strcount From Eclaimdenial,Eclaimdenialcode Where Billdate>= To_Date(?,'dd/MM/yyyy hh24:mi:ss') And Billdate<= To_Date(?,'dd/MM/yyyy hh24:mi:ss') And Trim(Eclaimdenialcode.Denial_Code)=Trim(Eclaimdenial.Denialcode) And status='Y' and REM_NO = TO_NUMBER(?) And genstatus is null And savestatus='Y' And substr(BillNo,5)=? "

            Else
                sQuery = "Select count(*) strcount From Eclaimdenial,Eclaimdenialcode Where Billdate>= To_Date(?,'dd/MM/yyyy hh24:mi:ss') And Billdate<= To_Date(?,'dd/MM/yyyy hh24:mi:ss') And Trim(Eclaimdenialcode.Denial_Code)=Trim(Eclaimdenial.Denialcode) And status='Y' and REM_NO = TO_NUMBER(?) And savestatus='Y' And substr(BillNo,5)=? "
            End If
            ' The dates are widened to whole days: From gets 00:00:00 and To gets 23:59:59, so
            ' equal From and To dates cover that entire day.
            cmd.Parameters.AddWithValue("?", Format(_dto.Fdate, "dd/MM/yyyy") & " 00:00:00")
            cmd.Parameters.AddWithValue("?", Format(_dto.Tdate, "dd/MM/yyyy") & " 23:59:59")
            cmd.Parameters.AddWithValue("?", If(_dto.Remno, ""))
            ' Billno is compared with substr(BillNo,5), which is the bill number without its first
            ' four characters. DenialDetails treats those four characters as the year.
            cmd.Parameters.AddWithValue("?", If(_dto.Billno, ""))

            ' The mh_code placeholder is appended after the four existing ones, and its value is
            ' added last so the positional binding still lines up.
            If centralhospital = "Y" Then
                sQuery = sQuery & " and Eclaimdenial.mh_code=? "
                cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("hoCode"), ""))
            End If

            cmd.Connection = con
            cmd.CommandText = sQuery

            Using Sqldr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(Sqldr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Any failure, including a missing session or connection error, yields Nothing, so
            ' callers must check before reading strcount.
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
#End Region


#Region "Update eclaimremitance"

    ''' <summary>
    ''' Stamps the remittance identified by Remno with the session user code, the current server
    ''' time and the resubmission file name.
    ''' </summary>
    Public Function UpdateEclaimremitance(ByVal _dto As EclaimResubmissionDto) As Boolean

        Dim ObjAppSettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        dt = New DataTable
        Dim sQuery As String = ""
        Dim sBillType As String = ""
        Dim centralhospital As String
        centralhospital = ""
        Dim multi As String = ConfigurationManager.AppSettings("Multi")
        If IsNothing(multi) Then
            multi = "N"
        End If
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            con.ConnectionString = ObjAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            centralhospital = HttpContext.Current.Session("CentralHospital")
            ' The timestamp is embedded as a literal, not a parameter. Invariant culture keeps the
            ' 12-hour AM/PM text fixed regardless of server culture, so it matches the 'hh:mi:ss
            ' am' mask.
            sQuery = "update Eclaimremitance set " & " ERC_RESubUScode  =?," & " ERC_RESubDt=To_Date('" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am'), " & " ERC_ResubFilename =? " & "where Rem_no= TO_NUMBER(?) "
            cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
            ' The file name is stored in upper case.
            cmd.Parameters.AddWithValue("?", _dto.Genfile.ToUpper())
            cmd.Parameters.AddWithValue("?", If(_dto.Remno, ""))
            If centralhospital = "Y" Then
                sQuery = sQuery & " and Eclaimremitance.mh_code=? "
                cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("hoCode"), ""))
            End If
            cmd.Connection = con
            cmd.CommandText = sQuery

            cmd.ExecuteNonQuery()
            con.Close()
            ' True only means the statement ran without error. An update that matched no
            ' remittance row still returns True.
            Return True
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region

#Region "Denial Details"
    ''' <summary>
    ''' Returns a DataSet holding one table of denial lines for the same bill, year, activity and
    ''' module that belong to other remittances (REM_NO differs from Remno), ordered by serial
    ''' number. The Netamount column is Netamount plus Copay, Rej is the raw Netamount, and Received
    ''' is Copay.
    ''' </summary>
    Public Function DenialDetails(ByVal _dto As EclaimResubmissionDto) As DataSet

        Dim ObjAppSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        Dim dt As New DataTable
        Dim Ds As New DataSet
        Dim sQuery As String = ""
        Dim sBillType As String = ""
        Dim centralhospital As String
        centralhospital = ""
        Dim multi As String = ConfigurationManager.AppSettings("Multi")
        If IsNothing(multi) Then
            multi = "N"
        End If
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            con.ConnectionString = ObjAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            centralhospital = HttpContext.Current.Session("CentralHospital")
            sQuery = "Select (serialno)Slno,Senderid, Billno,Billdate,Denialcode,Module,(Eclaimdenial.Cpt_Code)CptCode, Referenceno,Idpayer,(Netamount+Copay) Netamount,Netamount as Rej,Substr(Billno,5)Billslno, Initcap(Eclaimdenialcode.Denial_Descr)Denial_Descr,substr(billno,1,4)year,status,   INITCAP (eclaimcomment) eclaimcomment,eclaimtype,correctionamt,correctioncopay,COPAY As Received,eclaimwriteoff,INITCAP (internalcomment) internalcomment,savestatus,pd_code,ACTIVITYID From Eclaimdenial,Eclaimdenialcode Where  Trim(Eclaimdenialcode.Denial_Code)=Trim(Eclaimdenial.Denialcode) And Substr(Billno,5)=? And substr(billno,1,4)=? And Activityid=? And module=? and REM_NO <>TO_NUMBER(?) "
            cmd.Parameters.AddWithValue("?", If(_dto.Billno, ""))
            ' The year comes from the first four characters of BillSlno. A value shorter than four
            ' characters throws here, and the method then returns Nothing.
            cmd.Parameters.AddWithValue("?", _dto.BillSlno.Substring(0, 4))
            cmd.Parameters.AddWithValue("?", If(_dto.ActivityId, ""))
            cmd.Parameters.AddWithValue("?", If(_dto.Modules, ""))
            cmd.Parameters.AddWithValue("?", If(_dto.Remno, ""))

            If centralhospital = "Y" Then
                sQuery = sQuery & " and Eclaimdenial.mh_code=? "
                cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("hoCode"), ""))
            End If
            ' The ORDER BY clause is appended only after the optional mh_code filter so it stays
            ' last. The trailing space of the previous fragment separates it.
            sQuery = sQuery & "order by Slno,Billno"

            cmd.Connection = con
            cmd.CommandText = sQuery


            Using Sqldr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(Sqldr)
                ' The table is added to the DataSet after Load has read every row from the reader.
                Ds.Tables.Add(dt)
            End Using
            con.Close()
            Return Ds
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region
#Region "save claims details"

    ''' <summary>
    ''' Writes the edited comment, type, correction amounts, write-off and codes of each Diganocis
    ''' in DiganocisList back to its ECLAIMDENIAL row and marks the row status 'Y'. All rows are
    ''' written in one transaction, so either every row is updated or none is.
    ''' </summary>
    Public Function SaveDenialDetails(ByRef _dto As EclaimResubmissionDto) As Boolean
        Dim ObjAppSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        Dim ObjDbFunctions As New ClassDbFunctions
        Dim sQuery As String = ""
        Dim errMessage As String = ""
        Dim centralhospital As String
        centralhospital = ""
        Dim multi As String = ConfigurationManager.AppSettings("Multi")
        If IsNothing(multi) Then
            multi = "N"
        End If

        ''create transaction object
        Dim oledbTrans As OleDbTransaction

        Try
            con.ConnectionString = ObjAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            centralhospital = HttpContext.Current.Session("CentralHospital")

            ' The transaction starts before the loop and is committed only after the last row. A
            ' failure on any row therefore leaves earlier rows uncommitted.
            oledbTrans = con.BeginTransaction
            cmd.Transaction = oledbTrans

            For Each objSDL As Diganocis In _dto.DiganocisList
                ' The SQL is rebuilt and the parameters are cleared on every pass because the same
                ' command object is reused. Without this, the mh_code clause and its parameter
                ' would pile up across rows.
                sQuery = "update ECLAIMDENIAL set eClaimComment=?,eClaimType=?,correctionAmt=?,correctionCopay=?,internalComment=?, edc_rejcatcode=?, status='Y', SaveStatus=?, pd_code=?, Us_Code=?, eclaimwriteoff=? where substr(billno,5)=? and cpt_code=? and substr(billno,1,4)=? and REM_NO=TO_NUMBER(?)  and trim(serialno)=TO_NUMBER(?) "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(objSDL.eClaimComment, ""))
                cmd.Parameters.AddWithValue("?", If(objSDL.eClaimtype, ""))
                cmd.Parameters.AddWithValue("?", If(objSDL.correctionAmt, ""))
                cmd.Parameters.AddWithValue("?", If(objSDL.correctionCopay, ""))
                cmd.Parameters.AddWithValue("?", If(objSDL.internalComment, ""))
                cmd.Parameters.AddWithValue("?", If(objSDL.rejectioncat, ""))
                cmd.Parameters.AddWithValue("?", If(objSDL.SaveStatus, ""))
                cmd.Parameters.AddWithValue("?", If(objSDL.pdCode, ""))
                cmd.Parameters.AddWithValue("?", If(objSDL.UsCode, ""))
                cmd.Parameters.AddWithValue("?", If(objSDL.eclaimwriteoff, ""))
                cmd.Parameters.AddWithValue("?", If(objSDL.billNo, ""))
                cmd.Parameters.AddWithValue("?", If(objSDL.cptCode, ""))
                ' As in DenialDetails, the year is the first four characters of billSlno. A
                ' shorter value throws and rolls back the whole batch.
                cmd.Parameters.AddWithValue("?", objSDL.billSlno.Substring(0, 4))
                cmd.Parameters.AddWithValue("?", If(objSDL.REMNO, ""))
                cmd.Parameters.AddWithValue("?", If(objSDL.serialno, ""))

                If centralhospital = "Y" Then
                    sQuery = sQuery & " and Eclaimdenial.mh_code=? "
                    cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("hoCode"), ""))
                End If
                cmd.CommandText = sQuery
                cmd.ExecuteNonQuery()

            Next
            oledbTrans.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback undoes every row already updated in this call.
            If oledbTrans IsNot Nothing Then
                If oledbTrans IsNot Nothing Then oledbTrans.Rollback()
            End If
            errMessage = ex.Message
            If Not errMessage = "" Then
                ' A unique-constraint message that names PR_eclaimdenialmast is logged once as
                ' "Bill Number Duplicated ..." and then leaves through Exit Function. That returns
                ' the default Boolean, False. Other unique-constraint errors fall through to the
                ' general log line below.
                If InStr(UCase(errMessage), "UNIQUE CONSTRAINT", CompareMethod.Text) > 0 Then
                    If InStr(UCase(errMessage), "PR_eclaimdenialmast", CompareMethod.Text) > 0 Then
                        errMessage = "Bill Number Duplicated ..."
                        ObjAppSettings.SaveTextToFile("EclaimResubmissionDAL ; Method Name : " & Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & errMessage & " Exception Source : " & ex.Source, Nothing, "", "")
                        Exit Function
                    End If
                Else
                    ObjAppSettings.SaveTextToFile("EclaimResubmissionDAL ; Method Name : " & Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & errMessage & " Exception Source : " & ex.Source, Nothing, "", "")
                End If
                ObjAppSettings.SaveTextToFile("EclaimResubmissionDAL ; Method Name : " & Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & errMessage & " Exception Source : " & ex.Source, Nothing, "", "")
            End If
            ' The caller receives only False. The error text stays in the log and is not passed
            ' back through the ByRef dto.
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
#End Region
End Class
