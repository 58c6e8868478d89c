' Loads obstetric remark rows and antenatal visit dates for a patient, and saves gynaecology
' findings into the antenatal notes of a consultation. Each public method opens its own
' OleDbConnection from AppSettings, reads the shared sClinicalUser value and places it before
' every table name. SaveGynaecology first finds or creates the outpatient consultation, then
' updates or inserts one ANTENATALNOTES row keyed by its OPN_KEY, all in one transaction. Values
' are bound through AddTextParameter as positional "?" parameters, so the order of calls must
' match the order of placeholders. On any exception the methods log through Config.SaveTextToFile
' and return Nothing or False instead of rethrowing.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization

Partial Public Class AntenatalDAL

    ''' <summary>
    ''' Returns remark rows for one consultation or, when PatientNo is given, for that patient's
    ''' consultations. Nothing signals a failure, while no matches give an empty table.
    ''' </summary>
    Public Function LoadObstetricsRemarks(Optional ByVal OPNKey As Int32 = 0, Optional ByVal PatientNo As String = "", Optional ByVal nstartOpnkey As Long = 0) As DataTable
        Dim dbfunctions As New ClassDbFunctions()
        Dim Config As New AppSettings()
        Dim cn As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim da As New DataTable
        Dim sSql As String = ""
        Try
            cn.ConnectionString = Config.GetConnectionString
            cn.Open()
            ' sClinicalUser is a class field shared by every method here and is set again on each
            ' call before any SQL is built.
            sClinicalUser = Config.GetClinicalUser()
            cmd.Connection = cn

            ' With no patient number, OPNKey is the only filter, so leaving it at its default 0
            ' matches only rows whose OPN_KEY is 0.
            If PatientNo.Length = 0 Then
                sSql = "SELECT ORN_SLNO, OPN_KEY, PT_NO, IP_NO, DO_CODE, ORC_MHCODE, US_CODE, ORD_ENTDATE, to_char(ORD_DATE,'dd/mm/yyyy') ORD_DATE, ORC_BLOODGROUP, ORC_HAEMOGLOBIN, ORC_URINE, ORC_RBS,"
                sSql += " ORC_GCT, ORC_GTT, ORC_HBSAG, ORC_HIV, ORC_VRDL, ORC_TSH, ORC_PLATELET, ORC_HCV, ORC_HBA1C, ORC_FBS, ORC_PPBS, "
                ' Saved 'T' and Removed 'F' are constant columns on every returned row; ORD_DATE
                ' comes back as dd/mm/yyyy text, while the raw date is also returned as ORDDATE
                ' for sorting.
                sSql += " 'T' as Saved, 'F' as Removed, ORD_DATE ORDDATE,ORC_BT,ORC_CT FROM " & sClinicalUser & " OBSTETRICSREMARKS COURSE WHERE COURSE.OPN_KEY=" & OPNKey & ""
                ' Sorting on the raw date keeps chronological order; sorting the text column would
                ' put day first, so 02/01 of a later year would land before 15/12 of an earlier
                ' one.
                sSql += " ORDER BY ORDDATE "
            Else
                sSql = "SELECT ORN_SLNO, OPN_KEY, PT_NO, IP_NO, DO_CODE, ORC_MHCODE, US_CODE, ORD_ENTDATE, to_char(ORD_DATE,'dd/mm/yyyy') ORD_DATE, ORC_BLOODGROUP, ORC_HAEMOGLOBIN, ORC_URINE, ORC_RBS,"
                sSql += " ORC_GCT, ORC_GTT, ORC_HBSAG, ORC_HIV, ORC_VRDL, ORC_TSH, ORC_PLATELET, ORC_HCV, ORC_HBA1C, ORC_FBS, ORC_PPBS, "
                sSql += "'T' as Saved, 'F' as Removed , ORD_DATE ORDDATE,ORC_BT,ORC_CT FROM " & sClinicalUser & " OBSTETRICSREMARKS COURSE "
                sSql += " WHERE COURSE.pt_no=? "
                ' The patient number is the only bound parameter in this branch; the key filters
                ' below are appended to the text.
                AddTextParameter(cmd, PatientNo)
                If OPNKey <> 0 Then
                    sSql += " AND COURSE.OPN_KEY <> " & OPNKey & ""
                End If
                ' The two key filters combine, e.g. OPNKey 120 with nstartOpnkey 100 returns the
                ' patient's rows with keys 100 and above, except 120.
                If nstartOpnkey <> 0 Then
                    sSql += " AND COURSE.OPN_KEY >= " & nstartOpnkey & ""
                End If
                sSql += " ORDER BY ORDDATE "
            End If

            cmd.CommandText = sSql

            ' DataTable.Load reads the whole result, and the Using block closes the reader before
            ' the connection is closed.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                da.Load(dr)
            End Using
            cn.Close()
            Return da
        Catch ex As Exception
            ' The log line carries the class and method name, the exception message and the
            ' current request URL from HttpContext.Current.
            Config.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposal runs on both the success and the failure path.
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns True only after the transaction commits; any exception, including a consultation
    ''' that could not be saved, rolls back and returns False.
    ''' </summary>
    Public Function SaveGynaecology(ByVal OpconsultDTO As OpConsultDto, ByVal _AntenatalNotes As AntenatalDTO) As Boolean
        Dim Sqltranse As OleDbTransaction = Nothing
        Dim Config As New AppSettings
        Dim cn As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim OpDTO As New OpConsultDto
        Dim OpconsultDAL As New OpConsultDAL
        Dim nOPNKEY As Integer = 0
        Dim tval As Integer
        Dim strSQL As String = ""
        tval = 0
        Try
            sClinicalUser = Config.GetClinicalUser()
            ' The lookup by visit serial, patient and doctor runs before this connection and
            ' transaction exist, so it is not part of them.
            OpDTO = OpconsultDAL.GetOpConsultation(OpconsultDTO.VisitSlNo, OpconsultDTO.PatientNo, OpconsultDTO.DoctorCode, "N")
            cn.ConnectionString = Config.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            Sqltranse = cn.BeginTransaction
            cmd.Transaction = Sqltranse
            ' save Opconsultation
            If OpDTO.OpnKey = 0 Then
                OpconsultDTO = OpconsultDAL.Save(OpconsultDTO, cn, Sqltranse, "")
            Else
                ' Reassigning the ByVal parameter affects only this method; from here on the key,
                ' patient, visit serial, doctor and visit date all come from whichever DTO was
                ' chosen.
                OpconsultDTO = OpDTO
            End If

            ' Throwing here sends control to the catch block, which rolls back.
            If OpconsultDTO.OpnKey = 0 Then
                Throw New Exception("Failed to Save OpConsultation.")
            End If

            strSQL = "SELECT COUNT(OPN_KEY) FROM " & sClinicalUser & " ANTENATALNOTES WHERE OPN_KEY=" & OpconsultDTO.OpnKey & ""
            cmd.CommandText = strSQL
            ' Any count above zero means a notes row already exists, so saving the same
            ' consultation again updates that row instead of adding a second one.
            tval = cmd.ExecuteScalar

            With _AntenatalNotes
                If tval > 0 Then
                    ' The update stamps ANTE_EDDATE with SYSDATE and rewrites the user, ANC_MHCODE
                    ' and the 26 gynaecology fields, leaving PT_NO, IP_NO, DO_CODE and ANT_DATE as
                    ' they were inserted.
                    strSQL = "UPDATE " & sClinicalUser & " ANTENATALNOTES SET ANTE_EDDATE=SYSDATE, "
                    strSQL += "US_CODE=?,"
                    strSQL += "ANC_MHCODE=?,"
                    strSQL += "ANC_GYNBREAST=?,ANC_GYNPERABDOMEN=?,ANC_GYNSUI=?,ANC_GYNVULVA=?,ANC_GYNVAGINA=?,ANC_GYNSPECULAUM=?,ANC_GYNVIGINALEXAM=?,"
                    strSQL += "ANC_GYNFORCINES=?,ANC_GYNDIAGNOSIS=?,ANC_GYNSPCOMMENTS=?,ANC_GYNADVICE=?,ANC_GYNFOLLOWUP=?,ANC_GYNWELLBUILT=?,ANC_GYNUnderWeight=?,"
                    strSQL += "ANC_GYNOverWeight=?,ANC_GYNObese=?,ANC_GYNMorbidObese=?,ANC_GYNDiabeticDiet=?,ANC_GYNIronRich=?,ANC_GYNHighProtein=?,"
                    strSQL += "ANC_GYNRenalDiet=?,ANC_GYNHighSodium=?,ANC_GYNLowFat=?,ANC_GYNLowPurine=?,ANC_GYNPCODiet=?,ANC_GYNNORMALDIET=? "
                    strSQL += " WHERE OPN_KEY=" & OpconsultDTO.OpnKey & ""
                    ' There are 28 placeholders: user code, HOCODE, then the 26 fields in the
                    ' column order above; Clear starts the binding from an empty list.
                    cmd.Parameters.Clear()
                    ' A session value that is missing is bound as an empty string by
                    ' AddTextParameter.
                    AddTextParameter(cmd, HttpContext.Current.Session("USERCODE"))
                    AddTextParameter(cmd, HttpContext.Current.Session("HOCODE"))
                    AddTextParameter(cmd, .ANC_GYNBREAST)
                    AddTextParameter(cmd, .ANC_GYNPERABDOMEN)
                    AddTextParameter(cmd, .ANC_GYNSUI)
                    AddTextParameter(cmd, .ANC_GYNVULVA)
                    AddTextParameter(cmd, .ANC_GYNVAGINA)
                    AddTextParameter(cmd, .ANC_GYNSPECULAUM)
                    AddTextParameter(cmd, .ANC_GYNVIGINALEXAM)
                    AddTextParameter(cmd, .ANC_GYNFORCINES)
                    AddTextParameter(cmd, .ANC_GYNDIAGNOSIS)
                    AddTextParameter(cmd, .ANC_GYNSPCOMMENTS)
                    AddTextParameter(cmd, .ANC_GYNADVICE)
                    AddTextParameter(cmd, .ANC_GYNFOLLOWUP)
                    AddTextParameter(cmd, .ANC_GYNWELLBUILT)
                    AddTextParameter(cmd, .ANC_GYNUnderWeight)
                    AddTextParameter(cmd, .ANC_GYNOverWeight)
                    AddTextParameter(cmd, .ANC_GYNObese)
                    AddTextParameter(cmd, .ANC_GYNMorbidObese)
                    AddTextParameter(cmd, .ANC_GYNDiabeticDiet)
                    AddTextParameter(cmd, .ANC_GYNIronRich)
                    AddTextParameter(cmd, .ANC_GYNHighProtein)
                    AddTextParameter(cmd, .ANC_GYNRenalDiet)
                    AddTextParameter(cmd, .ANC_GYNHighSodium)
                    AddTextParameter(cmd, .ANC_GYNLowFat)
                    AddTextParameter(cmd, .ANC_GYNLowPurine)
                    AddTextParameter(cmd, .ANC_GYNPCODiet)
                    AddTextParameter(cmd, .ANC_GYNNormalDiet)
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                Else
                    ' OPN_KEY and ANT_DATE go into the text and ANTE_EDDATE uses SYSDATE, so 31 of
                    ' the values are "?" placeholders.
                    strSQL = "INSERT INTO " & sClinicalUser & " ANTENATALNOTES (OPN_KEY,PT_NO,IP_NO,DO_CODE,ANT_DATE,ANTE_EDDATE,US_CODE,ANC_MHCODE,"
                    strSQL += "ANC_GYNBREAST, ANC_GYNPERABDOMEN, ANC_GYNSUI, ANC_GYNVULVA, ANC_GYNVAGINA, ANC_GYNSPECULAUM, ANC_GYNVIGINALEXAM, "
                    strSQL += "ANC_GYNFORCINES, ANC_GYNDIAGNOSIS, ANC_GYNSPCOMMENTS, ANC_GYNADVICE, ANC_GYNFOLLOWUP, ANC_GYNWELLBUILT, ANC_GYNUNDERWEIGHT, "
                    strSQL += "ANC_GYNOVERWEIGHT, ANC_GYNOBESE, ANC_GYNMORBIDOBESE, ANC_GYNDIABETICDIET, ANC_GYNIRONRICH, ANC_GYNHIGHPROTEIN, "
                    strSQL += "ANC_GYNRENALDIET, ANC_GYNHIGHSODIUM, ANC_GYNLOWFAT, ANC_GYNLOWPURINE, ANC_GYNPCODIET,ANC_GYNNORMALDIET)"
                    strSQL += "  values(" & OpconsultDTO.OpnKey & ",?,?,"
                    ' Formatting with InvariantCulture and parsing with the same dd/MM/yyyy mask
                    ' in to_date keeps day and month in place whatever the server culture.
                    strSQL += " ?,to_date('" & OpconsultDTO.VisitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') ,"
                    strSQL += "  SYSDATE,?,"
                    strSQL += " ?,"
                    strSQL += "?,?,?,?,?,?,?,"
                    strSQL += "?,?,?,?,?,?,?,"
                    strSQL += "?,?,?,?,?,?,"
                    strSQL += "?,?,?,?,?,?)"
                    cmd.Parameters.Clear()
                    ' Binding follows the placeholders: patient, visit serial into IP_NO, doctor,
                    ' user code, HOCODE, then the same 26 fields as the update.
                    AddTextParameter(cmd, OpconsultDTO.PatientNo)
                    AddTextParameter(cmd, OpconsultDTO.VisitSlNo)
                    AddTextParameter(cmd, OpconsultDTO.DoctorCode)
                    AddTextParameter(cmd, HttpContext.Current.Session("USERCODE"))
                    AddTextParameter(cmd, HttpContext.Current.Session("HOCODE"))
                    AddTextParameter(cmd, .ANC_GYNBREAST)
                    AddTextParameter(cmd, .ANC_GYNPERABDOMEN)
                    AddTextParameter(cmd, .ANC_GYNSUI)
                    AddTextParameter(cmd, .ANC_GYNVULVA)
                    AddTextParameter(cmd, .ANC_GYNVAGINA)
                    AddTextParameter(cmd, .ANC_GYNSPECULAUM)
                    AddTextParameter(cmd, .ANC_GYNVIGINALEXAM)
                    AddTextParameter(cmd, .ANC_GYNFORCINES)
                    AddTextParameter(cmd, .ANC_GYNDIAGNOSIS)
                    AddTextParameter(cmd, .ANC_GYNSPCOMMENTS)
                    AddTextParameter(cmd, .ANC_GYNADVICE)
                    AddTextParameter(cmd, .ANC_GYNFOLLOWUP)
                    AddTextParameter(cmd, .ANC_GYNWELLBUILT)
                    AddTextParameter(cmd, .ANC_GYNUnderWeight)
                    AddTextParameter(cmd, .ANC_GYNOverWeight)
                    AddTextParameter(cmd, .ANC_GYNObese)
                    AddTextParameter(cmd, .ANC_GYNMorbidObese)
                    AddTextParameter(cmd, .ANC_GYNDiabeticDiet)
                    AddTextParameter(cmd, .ANC_GYNIronRich)
                    AddTextParameter(cmd, .ANC_GYNHighProtein)
                    AddTextParameter(cmd, .ANC_GYNRenalDiet)
                    AddTextParameter(cmd, .ANC_GYNHighSodium)
                    AddTextParameter(cmd, .ANC_GYNLowFat)
                    AddTextParameter(cmd, .ANC_GYNLowPurine)
                    AddTextParameter(cmd, .ANC_GYNPCODiet)
                    AddTextParameter(cmd, .ANC_GYNNormalDiet)
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                End If
                ' Commit is reached only after every statement on this transaction has succeeded.
                Sqltranse.Commit()
                cn.Close()
                Return True
            End With
        Catch ex As Exception
            ' Sqltranse is still Nothing when the failure came before BeginTransaction, such as in
            ' the consultation lookup or while opening the connection, so there is nothing to roll
            ' back.
            If Sqltranse IsNot Nothing Then
                If Sqltranse IsNot Nothing Then Sqltranse.Rollback()
            End If
            Config.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            ' The transaction is disposed only if it was begun.
            If Sqltranse IsNot Nothing Then
                Sqltranse.Dispose()
            End If
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns each distinct combination of date, key, IP_NO and doctor from the patient's
    ''' antenatal notes and infertility visits, newest date first; Nothing on failure.
    ''' </summary>
    Public Function LoadAntenatalNotesDates(ByVal patientNo As String) As DataTable
        Dim dbfunctions As New ClassDbFunctions()
        Dim Config As New AppSettings()
        Dim cn As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim da As New DataTable
        Dim sSql As String = ""
        Try
            cn.ConnectionString = Config.GetConnectionString
            cn.Open()
            sClinicalUser = Config.GetClinicalUser()
            cmd.Connection = cn

            sSql = "select distinct ANT_DATE,OPN_KEY,IP_NO,DO_CODE from (SELECT ANT_DATE,OPN_KEY,IP_NO,DO_CODE FROM " & sClinicalUser & " ANTENATALNOTES WHERE "
            sSql += " PT_NO=?"
            sSql += " UNION ALL"
            ' The infertility half takes its date from visitdetl joined on vsc_slno and returns
            ' VSC_SLNO under the IP_NO name, so both halves of the union share the same columns.
            sSql = sSql + " SELECT visitdetl.vsd_date ANT_DATE,OPN_KEY ,INFERTILITY.VSC_SLNO IP_NO,INFERTILITY.DO_CODE FROM " & sClinicalUser & " INFERTILITY,visitdetl WHERE "
            sSql += " INFERTILITY.vsc_slno=visitdetl.vsc_slno and INFERTILITY.PT_NO=?"
            ' UNION ALL keeps duplicates across the two halves, and the outer DISTINCT then
            ' removes them.
            sSql += " ) ORDER BY ANT_DATE DESC "
            ' Because binding is positional, the same patient number is added twice, once for each
            ' "?".
            AddTextParameter(cmd, patientNo)
            AddTextParameter(cmd, patientNo)

            cmd.CommandText = sSql

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                da.Load(dr)
            End Using
            cn.Close()
            Return da
        Catch ex As Exception
            Config.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Converts any value to text, with Nothing becoming an empty string. OLE DB binds by position,
    ''' so the "?" name carries no meaning and the call order decides which placeholder each value
    ''' fills.
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        cmd.Parameters.AddWithValue("?", If(value Is Nothing, "", value.ToString()))
    End Sub
End Class
