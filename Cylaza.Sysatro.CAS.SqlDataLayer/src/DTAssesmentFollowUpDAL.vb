' Saves and reads diet assessment follow-up records in DTFOLLOWUPFORM over OleDb. The save method
' checks whether the DTO's serial number already exists and then either inserts a new row under a
' database-generated serial or updates the existing row, all inside one transaction. The two read
' methods return DataTables filtered by patient and doctor, and optionally by IP number or visit
' serial. Every statement uses positional ? placeholders, so AddTextParameter calls must follow
' the exact order of the placeholders in the SQL text. Each method opens and disposes its own
' connection, and logs failures through AppSettings.SaveTextToFile.
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core

Public Class DTAssesmentFollowUpDAL



    ''' <summary>
    ''' Returns True only after the commit succeeds; any exception rolls back, is logged and yields
    ''' False. It reads Session("HoCode") and the current Request, so it needs a live HttpContext.
    ''' </summary>
    Public Function SaveDietFollowUp(ByVal DtFollowUPdto As DTAssessmentFollowupDto) As Boolean
        Dim FSet As New AppSettings
        Dim dbf As New ClassDbFunctions
        Dim oleCon As New OleDb.OleDbConnection
        Dim oleCmd As New OleDb.OleDbCommand
        Dim Sql As String = ""
        Dim ExSlno As String = ""
        Dim NewEpsdSLNO As String = ""
        Dim str As String
        Dim objTrans As OleDb.OleDbTransaction = Nothing

        Try
            oleCon.ConnectionString = FSet.GetConnectionString

            oleCon.Open()
            oleCmd.Connection = oleCon
            ' The lookup, the serial generation and the write share this transaction. OleDb
            ' rejects commands on a connection with a pending transaction unless the command's
            ' Transaction is set.
            objTrans = oleCon.BeginTransaction
            oleCmd.Transaction = objTrans

            Sql = "select DFC_SLNO from DTFOLLOWUPFORM where DFC_SLNO=? "
            oleCmd.CommandText = Sql
            oleCmd.Parameters.Clear()
            AddTextParameter(oleCmd, DtFollowUPdto.DfcSLNO)
            ' ExecuteScalar returns Nothing when no row matches, and VB treats Nothing = "" as
            ' True, so a missing row takes the insert branch. An empty DfcSLNO is bound as DBNull,
            ' "= NULL" matches nothing, and that also leads to an insert.
            ExSlno = oleCmd.ExecuteScalar

            If ExSlno = "" Then
                ' The new serial comes from a database function given the four-digit year of the
                ' database clock and the session's HoCode.
                Sql = "select FN_DTFOLLOWUP_SLNO(TO_CHAR(SYSDATE, 'YYYY') ,?) from dual"
                oleCmd.CommandText = Sql
                oleCmd.Parameters.Clear()
                AddTextParameter(oleCmd, HttpContext.Current.Session("HoCode"))
                NewEpsdSLNO = oleCmd.ExecuteScalar


                ' There are 16 columns but 15 placeholders, because DFD_EDDATE takes sysdate
                ' directly. A column added here needs its ? and its parameter in the same relative
                ' position.
                Sql = " INSERT INTO DTFOLLOWUPFORM ( "
                oleCmd.Parameters.Clear()
                Sql = Sql & "  DFC_SLNO   , PT_NO, DO_CODE,IP_NO,VSC_SLNO, US_CODE ,  DFN_HEIGHT ,  "
                Sql = Sql & "    DFN_WEIGHT,DFN_BMI, DFD_EDDATE ,DFN_PROTREQ,DFN_TEE,DFD_DATETIME,DFC_DIETPRESC,DFC_DIETINTAKE,DFC_MHCODE) VALUES ( "
                Sql = Sql & "? ,"
                AddTextParameter(oleCmd, NewEpsdSLNO)
                Sql = Sql & "?,"
                AddTextParameter(oleCmd, DtFollowUPdto.PTNo)
                Sql = Sql & "?,"
                AddTextParameter(oleCmd, DtFollowUPdto.DoCode)
                Sql = Sql & "?, "
                AddTextParameter(oleCmd, DtFollowUPdto.IPNO)
                Sql = Sql & "?, "
                AddTextParameter(oleCmd, DtFollowUPdto.VSCSLNO)
                Sql = Sql & "?, "
                AddTextParameter(oleCmd, DtFollowUPdto.USCode)
                Sql = Sql & "? ,"
                AddTextParameter(oleCmd, DtFollowUPdto.DFNHEIGHT)
                Sql = Sql & "?,"
                AddTextParameter(oleCmd, DtFollowUPdto.DFNWEIGHT)
                Sql = Sql & "?,"
                AddTextParameter(oleCmd, DtFollowUPdto.DFNBMI)
                Sql = Sql & "sysdate,"
                Sql = Sql & "?, "
                AddTextParameter(oleCmd, DtFollowUPdto.DFNPROTREQ)
                Sql = Sql & "?, "
                AddTextParameter(oleCmd, DtFollowUPdto.DFNTEE)
                Sql = Sql & "to_date(?,'dd/MM/yyyy hh:mi:ss AM'),"
                ' The invariant culture keeps the tt designator as AM/PM whatever the server
                ' culture, so it matches the Oracle mask. Because hh is 12-hour, a quarter past
                ' three in the afternoon is sent as 03:15:00 PM.
                AddTextParameter(oleCmd, DtFollowUPdto.DFDDATETIME.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                Sql = Sql & "?,"
                AddTextParameter(oleCmd, DtFollowUPdto.DFCDIETPRESC)
                Sql = Sql & "?,"
                AddTextParameter(oleCmd, DtFollowUPdto.DFCDIETINTAKE)
                Sql = Sql & "?)"
                AddTextParameter(oleCmd, HttpContext.Current.Session("HoCode"))
                oleCmd.CommandText = Sql
                oleCmd.ExecuteNonQuery()

            Else

                ' The update rewrites only the measurement and diet columns and refreshes
                ' DFD_EDDATE. The patient, doctor, IP, visit, user and HoCode columns keep their
                ' inserted values, and the row is found by the serial returned from the lookup.
                Sql = " update DTFOLLOWUPFORM set "
                oleCmd.Parameters.Clear()
                Sql = Sql & "DFN_HEIGHT=?,"
                AddTextParameter(oleCmd, DtFollowUPdto.DFNHEIGHT)
                Sql = Sql & "DFN_WEIGHT=?, "
                AddTextParameter(oleCmd, DtFollowUPdto.DFNWEIGHT)
                Sql = Sql & "DFN_BMI=?, "
                AddTextParameter(oleCmd, DtFollowUPdto.DFNBMI)
                Sql = Sql & "DFD_EDDATE=sysdate,"
                Sql = Sql & "DFN_PROTREQ=? ,"
                AddTextParameter(oleCmd, DtFollowUPdto.DFNPROTREQ)
                Sql = Sql & "DFN_TEE=?,"
                AddTextParameter(oleCmd, DtFollowUPdto.DFNTEE)
                Sql = Sql & "DFD_DATETIME=to_date(?,'dd/MM/yyyy hh:mi:ss AM'),"
                AddTextParameter(oleCmd, DtFollowUPdto.DFDDATETIME.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                Sql = Sql & "DFC_DIETPRESC=?, "
                AddTextParameter(oleCmd, DtFollowUPdto.DFCDIETPRESC)
                Sql = Sql & "DFC_DIETINTAKE=? "
                AddTextParameter(oleCmd, DtFollowUPdto.DFCDIETINTAKE)
                Sql = Sql & " where  DFC_SLNO=?"
                AddTextParameter(oleCmd, ExSlno)
                oleCmd.CommandText = Sql
                oleCmd.ExecuteNonQuery()

            End If


            objTrans.Commit()

            oleCon.Close()
            Return True
        Catch ex As Exception
            ' objTrans is still Nothing if the failure happened while opening the connection, so
            ' there is nothing to roll back in that case.
            If objTrans IsNot Nothing Then objTrans.Rollback()
            FSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oleCmd.Dispose()
            oleCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' For type "IP" the visitorIpno argument filters IP_NO, and for "OP" the same argument filters
    ''' VSC_SLNO. Any other type applies only the patient and doctor filters. There is no ORDER BY,
    ''' so row order is whatever the database returns. No transaction is used.
    ''' </summary>
    Public Function GetDietAssessmentFollowUp(ByVal ptno As String, ByVal visitorIpno As String, ByVal doccode As String, ByVal type As String) As DataTable
        Dim FSet As New AppSettings
        Dim oleCmd As New OleDb.OleDbCommand
        Dim oleCon As New OleDb.OleDbConnection
        Dim str As String = ""
        Dim dt As New DataTable
        Try
            oleCon.ConnectionString = FSet.GetConnectionString

            oleCon.Open()
            oleCmd.Connection = oleCon


            str = " SELECT "
            str = str & "  DFC_SLNO,"
            str = str & " DFD_DATETIME,"
            str = str & " DFC_DIETPRESC,"
            str = str & " DFC_DIETINTAKE,DFN_PROTREQ,DFN_TEE,DFN_HEIGHT,DFN_WEIGHT,DFN_BMI"
            str = str & " FROM "
            str = str & " DTFOLLOWUPFORM"
            str = str & " WHERE "
            str = str & " DTFOLLOWUPFORM.PT_NO= ? "
            AddTextParameter(oleCmd, ptno)
            str = str & " AND DTFOLLOWUPFORM.DO_CODE= ?"
            AddTextParameter(oleCmd, doccode)

            If type = "IP" Then
                str = str & " AND  DTFOLLOWUPFORM.IP_NO =? "
                AddTextParameter(oleCmd, visitorIpno)
            ElseIf type = "OP" Then
                str = str & " AND  DTFOLLOWUPFORM.VSC_SLNO =? "
                AddTextParameter(oleCmd, visitorIpno)
            End If

            oleCmd.CommandText = str
            Using dr As OleDb.OleDbDataReader = oleCmd.ExecuteReader()
                ' Load reads the whole result set before the reader is disposed, and the
                ' connection is disposed afterwards in Finally.
                dt.Load(dr)


            End Using
            Return dt


        Catch ex As Exception
            FSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' An error returns Nothing, while no matches return an empty table, so callers must
            ' tell these two cases apart.
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the same follow-up rows joined with patient, doctor, department and salutation
    ''' details for printing. The filters behave the same way as in GetDietAssessmentFollowUp.
    ''' </summary>
    Public Function GetDietAssesmentFollowupPrint(ByVal ptno As String, ByVal visitorIpno As String, ByVal doccode As String, ByVal type As String) As DataTable
        Dim FSet As New AppSettings
        Dim oleCmd As New OleDb.OleDbCommand
        Dim oleCon As New OleDb.OleDbConnection
        Dim str As String = ""
        Dim dt As New DataTable

        Try
            oleCon.ConnectionString = FSet.GetConnectionString

            oleCon.Open()
            oleCmd.Connection = oleCon


            str = " SELECT "
            str = str & " F.pt_no,F.DFC_SLNO,"
            str = str & " F.DFD_DATETIME,"
            str = str & " F.DFN_HEIGHT,"
            str = str & " F.DFN_WEIGHT,"
            str = str & " F.DFN_BMI,"
            str = str & " F.DFD_EDDATE,"
            str = str & " F.DFN_PROTREQ,"
            str = str & " F.DFN_TEE,"
            str = str & " F.DFD_DATETIME,"
            str = str & " F.DFC_DIETPRESC,"
            str = str & " F.DFC_DIETINTAKE,"
            '***Patient Details
            str = str & "initcap(replace(D.SAC_ALIAS,'.','') || '. ' ||p.PTC_PTNAME) ptname,p.ptc_sex, p.ptn_yearage,p.ptc_mobile,p.ptc_loadd1,p.ptc_loadd3,A.doc_name,"
            ' This scalar subquery's placeholder comes first in the SQL text, so doccode is bound
            ' first here. It is bound again later for the F.DO_CODE filter.
            str = str & "(SELECT initcap(replace(S.SAC_ALIAS,'.','') || '. ' ) docsal FROM Doctor d, SALUTATION s WHERE D.SA_CODE = S.SA_CODE(+) and D.do_code=?) DocSacAlias,"
            AddTextParameter(oleCmd, doccode)
            str = str & "nvl(C.DPC_DESC,'') department,"
            ' A doctor with no matching department gets DocDpType 'D'.
            str = str & " nvl(C.DPC_DPTYPE,'D') DocDpType,"
            str = str & " nvl(A.doc_qual,'') docqual,"
            str = str & " nvl(D.SAC_ALIAS,'.') PatSacAlias,"
            str = str & " nvl(p.ptc_email,'')email,nvl(p.ptd_dob,'') dob,nvl(p.ptc_prphone,'') hphone "
            str = str & "  FROM "
            str = str & " DTFOLLOWUPFORM F"
            str = str & ",PATIENT P,DOCTOR A, Speciality B,DepartMent C,salutation D"
            str = str & " WHERE "
            ' Patient and doctor are inner joins, so follow-ups without a matching patient or
            ' doctor row are omitted. Speciality, department and salutation use (+) outer joins
            ' and never drop rows.
            str = str & " F.PT_NO=P.PT_NO AND F.DO_CODE=A.DO_CODE AND"

            str = str & " A.SP_CODE = B.SP_CODE(+) "
            str = str & " and B.DP_CODE=C.DP_CODE(+)"
            str = str & " AND P.SA_CODE = D.SA_CODE(+) "

            str = str & " AND F.PT_NO= ? "
            AddTextParameter(oleCmd, ptno)
            str = str & " AND F.DO_CODE= ?"
            AddTextParameter(oleCmd, doccode)
            If type = "IP" Then
                str = str & " AND  F.IP_NO =? "
                AddTextParameter(oleCmd, visitorIpno)
            ElseIf type = "OP" Then
                str = str & " AND  F.VSC_SLNO =? "
                AddTextParameter(oleCmd, visitorIpno)
            End If

            oleCmd.CommandText = str
            Using dr As OleDb.OleDbDataReader = oleCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            FSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Appends an unnamed VarWChar parameter, because OleDb binds parameters purely by position.
    ''' Convert.ToString turns Nothing and DBNull into "", which is then stored as DBNull.
    ''' Whitespace is not treated as empty and is sent unchanged. Numbers and other values are sent
    ''' as text and left to the database to convert.
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal cmd As OleDb.OleDbCommand, ByVal value As Object)
        Dim text As String = Convert.ToString(value)
        Dim parameter As OleDb.OleDbParameter = cmd.Parameters.Add("?", OleDb.OleDbType.VarWChar)
        If String.IsNullOrEmpty(text) Then
            parameter.Value = DBNull.Value
        Else
            parameter.Value = text
        End If
    End Sub

End Class
