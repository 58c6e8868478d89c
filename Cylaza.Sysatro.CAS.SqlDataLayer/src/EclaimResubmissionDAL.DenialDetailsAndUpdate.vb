' Reads and updates e-claim denial records in an Oracle-style database through OleDb, taking every
' filter from the EclaimResubmissionDto it is given. GetDenialDetails returns a DataSet with one
' table of denied bill lines joined to their denial descriptions. For IPC bills it also appends
' that bill's DRG procedure services. EclaimDenialUpdate writes genstatus onto matching denial
' rows. Both methods use the same keys: the bill serial is Billno from its fifth character on, the
' year is Billno's first four characters, and the date window covers whole days.
Imports System
Imports System.Data
Imports System.Data.Sql
Imports System.Exception
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb

Partial Public Class EclaimResubmissionDAL

    ''' <summary>
    ''' Picks one of four queries by module and GenerateBill, binds the shared filters, and for IPC
    ''' adds a union. It returns Nothing on any error.
    ''' </summary>
    Public Function GetDenialDetails(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim appset As New AppSettings
        Dim oOleConnection As New OleDbConnection
        Dim oOleCommand As New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim dt1 As DataTable = New DataTable
        Dim ds As DataSet = New DataSet
        Dim strquery As String = ""
        Dim Test As String = ""
        Dim logQuery As String = ""
        Try
            sClinicalUser = appset.GetClinicalUser()
            oOleConnection.ConnectionString = appset.GetConnectionString()
            oOleConnection.Open()
            oOleCommand.Connection = oOleConnection

            ' OPR and BIL queries leave out ACTIVITYID, while every other module selects it. When
            ' GenerateBill is false, a genstatus-is-null test limits the result to rows
            ' EclaimDenialUpdate has not yet marked. stdcon1 is pasted into the SQL as text
            ' between two conditions, so it must be empty or begin with its own And.
            If _dto.Modules = "OPR" Or _dto.Modules = "BIL" Then
                If Not _dto.GenerateBill Then
                    ' Row_Number over the single constant partition numbers the rows 1, 2, 3 and
                    ' so on in Billno order.
                    strquery = "Select Row_Number() Over (Partition By 1 Order By Billno)Slno," &
                                "Senderid, Billno,Billdate,Denialcode,Module,(Eclaimdenial.Cpt_Code)CptCode, Referenceno,Idpayer,Netamount," &
                                "Substr(Billno,5)Billslno, Initcap(Eclaimdenialcode.Denial_Descr)Denial_Descr,substr(billno,1,4)year,status, " &
                                " initcap(eclaimcomment)eclaimcomment,eclaimtype,correctionamt,correctioncopay,internalcomment,pd_code,INSSUBNO,EDC_Activityno From Eclaimdenial,Eclaimdenialcode " &
                                "Where  Trim(Eclaimdenialcode.Denial_Code)=Trim(Eclaimdenial.Denialcode) " &
                                _dto.stdcon1 & " And Substr(Billno,5)=? And substr(billno,1,4)=? And module=?" &
                                " And savestatus='Y' And " &
                                "Billdate>= To_Date(?,'dd/MM/yyyy hh24:mi:ss') And Billdate<= " &
                                "To_Date(?,'dd/MM/yyyy hh24:mi:ss') And status='Y' And genstatus is null "
                Else
                    strquery = "Select Row_Number() Over (Partition By 1 Order By Billno)Slno," &
                                "Senderid, Billno,Billdate,Denialcode,Module,(Eclaimdenial.Cpt_Code)CptCode, Referenceno,Idpayer,Netamount," &
                                "Substr(Billno,5)Billslno, Initcap(Eclaimdenialcode.Denial_Descr)Denial_Descr,substr(billno,1,4)year,status, " &
                                " initcap(eclaimcomment)eclaimcomment,eclaimtype,correctionamt,correctioncopay,internalcomment,pd_code,INSSUBNO,EDC_Activityno From Eclaimdenial,Eclaimdenialcode " &
                                "Where  Trim(Eclaimdenialcode.Denial_Code)=Trim(Eclaimdenial.Denialcode) " &
                                _dto.stdcon1 & " And Substr(Billno,5)=? And substr(billno,1,4)=? And module=?" &
                                " And savestatus='Y' And " &
                                "Billdate>= To_Date(?,'dd/MM/yyyy hh24:mi:ss') And Billdate<= " &
                                "To_Date(?,'dd/MM/yyyy hh24:mi:ss') And status='Y' "

                End If
            Else
                If Not _dto.GenerateBill Then
                    strquery = "Select Row_Number() Over (Partition By 1 Order By Billno)Slno," &
                               "Senderid, Billno,Billdate,Denialcode,Module,(Eclaimdenial.Cpt_Code)CptCode, Referenceno,Idpayer,Netamount," &
                               "Substr(Billno,5)Billslno, Initcap(Eclaimdenialcode.Denial_Descr)Denial_Descr,substr(billno,1,4)year,status, " &
                               " initcap(eclaimcomment)eclaimcomment,eclaimtype,correctionamt,correctioncopay,internalcomment,pd_code,ACTIVITYID,INSSUBNO,EDC_Activityno From Eclaimdenial,Eclaimdenialcode " &
                               "Where  Trim(Eclaimdenialcode.Denial_Code)=Trim(Eclaimdenial.Denialcode) " &
                               _dto.stdcon1 & " And Substr(Billno,5)=? And substr(billno,1,4)=? And module=?" &
                               " And savestatus='Y' And " &
                               "Billdate>= To_Date(?,'dd/MM/yyyy hh24:mi:ss') And Billdate<= " &
                               "To_Date(?,'dd/MM/yyyy hh24:mi:ss') "
                    ' The TopUp filter exists only on this non-OPR/BIL path; the OPR and BIL
                    ' queries ignore TopUp.
                    If _dto.TopUp Then
                        strquery += " AND eclaimdenial.ECC_TOPUPCLAIM = 'Y' "
                    End If
                    ' Appended after the optional TopUp clause so the And chain stays valid
                    ' whether or not TopUp was added.
                    strquery += "And status='Y' And genstatus is null "
                Else
                    strquery = "Select Row_Number() Over (Partition By 1 Order By Billno) Slno," &
                               "Senderid, Billno,Billdate,Denialcode,Module,(Eclaimdenial.Cpt_Code)CptCode, Referenceno,Idpayer,Netamount," &
                               "Substr(Billno,5)Billslno, Initcap(Eclaimdenialcode.Denial_Descr)Denial_Descr,substr(billno,1,4)year,status, " &
                               " initcap(eclaimcomment)eclaimcomment,eclaimtype,correctionamt,correctioncopay,internalcomment,pd_code,ACTIVITYID,INSSUBNO,EDC_Activityno From Eclaimdenial,Eclaimdenialcode " &
                               "Where  Trim(Eclaimdenialcode.Denial_Code)=Trim(Eclaimdenial.Denialcode) " &
                               _dto.stdcon1 & " And Substr(Billno,5)=? And substr(billno,1,4)=? And module=?" &
                               " And savestatus='Y' And " &
                               "Billdate>= To_Date(?,'dd/MM/yyyy hh24:mi:ss') And Billdate<= " &
                               "To_Date(?,'dd/MM/yyyy hh24:mi:ss') "
                    If _dto.TopUp Then
                        strquery += " AND eclaimdenial.ECC_TOPUPCLAIM = 'Y' "
                    End If
                    strquery += "And status='Y' "
                End If
            End If

            ' OleDb binds ? placeholders by position, so these five must follow the order of the ?
            ' marks above. For example, a stored Billno of ABCD0042 matches when _dto.Billno is
            ' 0042 and _dto.Slno starts with ABCD. The & "" turns Nothing into an empty string.
            oOleCommand.Parameters.AddWithValue("?", _dto.Billno & "")
            ' Substring throws if Slno is Nothing or shorter than four characters, and the Catch
            ' turns that into a Nothing result.
            oOleCommand.Parameters.AddWithValue("?", _dto.Slno.Substring(0, 4))
            oOleCommand.Parameters.AddWithValue("?", _dto.Modules & "")
            ' The from date gets 00:00:00 and the to date gets 23:59:59, so both end days are
            ' included in full.
            oOleCommand.Parameters.AddWithValue("?", Format(_dto.Fdate, "dd/MM/yyyy") & " 00:00:00")
            oOleCommand.Parameters.AddWithValue("?", Format(_dto.Tdate, "dd/MM/yyyy") & " 23:59:59")

            ' IPC never matches OPR or BIL, so the first half is always an ACTIVITYID query. The
            ' union's column list must keep that query's count and order. The added rows carry
            ' Slno 0 and blank denial fields. Their eclaimtype comes from the saved IPC denial
            ' rows of the same serial and year.
            If _dto.Modules = "IPC" Then
                strquery = strquery & " Union all " &
                "Select 0 Slno,'' Senderid,  Disbillmast.DM_NO Billno,Disbillmast.DMD_DATE Billdate,'' Denialcode,'IPC' Module,'' CptCode, '' Referenceno," &
                "'' Idpayer,0 Netamount,Disbillmast.Dmc_Slno Billslno, " &
                "'' Denial_Descr,substr(Disbillmast.Dmc_Slno,1,4)year,'' status,  " &
                " '' eclaimcomment,(select distinct eclaimtype from eclaimdenial " &
                "where   SUBSTR(Billno,5)                    =? " &
                "AND SUBSTR(billno,1,4)                  =? " &
                "AND module                              ='IPC'  " &
                _dto.stdcon1 & " AND savestatus                          ='Y' " &
                ") eclaimtype,0 correctionamt,0 correctioncopay,'' internalcomment,Patservice.pd_code,'' ACTIVITYID,0 INSSUBNO,'' EDC_Activityno From Patservice,Disbillmast,Ipadmiss,Prodescription " &
                "Where Patservice.Dmc_Slno = Disbillmast.Dmc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No   And Patservice.Pd_Code = Prodescription.Pd_Code  And Prodescription.PDC_DRGPROC='Y' " &
                " And Nvl(Patservice.Svc_Cancel,'N') = 'N' " &
                "And Disbillmast.Dmc_Slno =? "
                ' These three come after the first five because the union's placeholders follow
                ' the main query's in the SQL text.
                oOleCommand.Parameters.AddWithValue("?", _dto.Billno & "")
                oOleCommand.Parameters.AddWithValue("?", _dto.Slno.Substring(0, 4))
                oOleCommand.Parameters.AddWithValue("?", _dto.Slno)
            End If
            ' In a union this ORDER BY sorts the combined rows, so added IPC rows sit among the
            ' denial rows by Billno.
            strquery += " order by Billno "

            oOleCommand.CommandText = strquery
            ' Load reads every row before the reader closes, so the DataSet still holds its single
            ' table after the connection is closed.
            Using oOleReader = oOleCommand.ExecuteReader
                dt.Load(oOleReader)
                ds.Tables.Add(dt)
            End Using
            oOleConnection.Close()
            Return ds
        Catch ex As Exception
            ' Logs the method name and the current request's RawUrl, then returns Nothing, so
            ' callers must check for Nothing before using the DataSet.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on success and failure alike; Close above is reached only on success.
            oOleCommand.Dispose()
            oOleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets genstatus on the denial rows of one bill activity and remittance within the date
    ''' window.
    ''' </summary>
    Public Function EclaimDenialUpdate(ByVal _dto As EclaimResubmissionDto) As Boolean
        Dim appset As New AppSettings
        Dim oOleConnection As New OleDbConnection
        Dim oOleCommand As New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim strquery As String = ""
        Dim Test As String = ""

        Try
            sClinicalUser = appset.GetClinicalUser()
            oOleConnection.ConnectionString = appset.GetConnectionString()
            oOleConnection.Open()

            ' Unlike GetDenialDetails, this does not filter on savestatus or status and does not
            ' apply stdcon1.
            strquery = "update ECLAIMDENIAL set genstatus=? " &
            "where substr(billno,5)=? " &
            "and ACTIVITYID=? " &
            "and substr(billno,1,4)=? " &
            "and REM_NO=? " &
            "and MODULE=? " &
            "And Billdate >= To_Date(?,'dd/MM/yyyy hh24:mi:ss') And " &
            "Billdate <= To_Date(?,'dd/MM/yyyy hh24:mi:ss') "

            oOleCommand.Connection = oOleConnection
            oOleCommand.CommandText = strquery
            ' genstatus is bound first because the SET placeholder comes before the WHERE
            ' placeholders.
            oOleCommand.Parameters.AddWithValue("?", _dto.genstatus & "")
            oOleCommand.Parameters.AddWithValue("?", _dto.Billno & "")
            oOleCommand.Parameters.AddWithValue("?", _dto.ActivityId & "")
            ' The year comes from _dto.Year here, not from the first four characters of Slno as in
            ' GetDenialDetails.
            oOleCommand.Parameters.AddWithValue("?", _dto.Year & "")
            oOleCommand.Parameters.AddWithValue("?", _dto.Remno & "")
            oOleCommand.Parameters.AddWithValue("?", _dto.Modules & "")
            oOleCommand.Parameters.AddWithValue("?", Format(_dto.Fdate, "dd/MM/yyyy") & " 00:00:00")
            oOleCommand.Parameters.AddWithValue("?", Format(_dto.Tdate, "dd/MM/yyyy") & " 23:59:59")
            ' The affected-row count is discarded.
            oOleCommand.ExecuteNonQuery()

            oOleConnection.Close()
            ' The 1 converts to True, so the result is True whenever the statement runs, even if
            ' it matched no rows.
            Return 1

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' The 0 converts to False after the failure is logged.
            Return 0
        Finally
            oOleCommand.Dispose()
            oOleConnection.Dispose()
        End Try

    End Function

End Class
