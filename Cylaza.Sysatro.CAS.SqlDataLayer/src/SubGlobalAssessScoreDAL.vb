' Reads and writes the SubGlobalAssessScore table through OleDb, with SQL written in Oracle syntax
' (sysdate, dual, nvl, (+) outer joins). Each public method opens its own connection from
' AppSettings and disposes it in Finally. Every value goes through AddParam as a positional "?"
' parameter, so the order of AddParam calls must match the order of "?" marks in the SQL text.
' Save draws a new serial number and inserts it in one transaction, and Update finds its row by
' that serial. On any exception the writes roll back and return False, the reads return Nothing,
' and the error is logged through AppSettings.SaveTextToFile.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
Public Class SubGlobalAssessScoreDAL

    ''' <summary>
    ''' Binds a value as a text parameter and turns Nothing into "", so a missing DTO field is sent
    ''' as an empty string. OleDb ignores the "?" name and binds by position only.
    ''' </summary>
    Private Shared Sub AddParam(ByVal cmd As OleDb.OleDbCommand, ByVal value As String)
        cmd.Parameters.AddWithValue("?", If(value, ""))
    End Sub

    ''' <summary>
    ''' Creates one row and returns True once the insert is committed. The serial number is fetched
    ''' first and then written into the DTO's sac_slno field, which is set before the insert runs.
    ''' So the caller's object keeps that number even when the insert fails and Save returns False.
    ''' </summary>
    Public Function Save(ByVal Subglobal As SubGlobalAssessScoreDto) As Boolean

        Dim objTrans As OleDb.OleDbTransaction
        Dim objSettings As New AppSettings
        Dim objComn As ClassDbFunctions
        Dim Sqlstr As String = ""
        Dim onlyTax As String = ""

        Dim objConn As New OleDb.OleDbConnection
        Dim objCmd As New OleDb.OleDbCommand
        objComn = New ClassDbFunctions

        Try

            objConn.ConnectionString = objSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn
            ' The serial lookup and the insert share this transaction, so both commit or roll back
            ' together.
            objTrans = objConn.BeginTransaction
            objCmd.Transaction = objTrans

            ' The database function gets the current four-digit year from the server clock and the
            ' mh_code, and returns the serial used as SAC_Slno. For example, mh_code "M1" in year
            ' 2024 calls the function with ('2024','M1').
            Sqlstr = "select FN_SUBGLOBASSES_SLNO(TO_CHAR(SYSDATE, 'YYYY') ,?) from dual"
            objCmd.CommandText = Sqlstr
            AddParam(objCmd, Subglobal.mh_code)
            Subglobal.sac_slno = objCmd.ExecuteScalar()
            ' The command object is reused for the insert, so the lookup's one parameter must be
            ' cleared. Otherwise it would bind to the insert's first "?" and shift every later
            ' value by one place.
            objCmd.Parameters.Clear()

            ' SAD_EDDATE comes from sysdate instead of a parameter. That leaves fifteen "?" marks,
            ' matched by the fifteen AddParam calls below in the same column order.
            Sqlstr = " INSERT INTO SubGlobalAssessScore ( "
            Sqlstr &= "  SAC_Slno  , PT_NO, DO_CODE,IP_NO,VSC_SLNO, US_CODE ,  SAD_EDDATE,  "
            Sqlstr &= "    SAN_WEIGHTCHANGE,SAN_CHANGEFOOD, SAN_GISYMPTOM ,SAN_FUNCSTATUS,SAN_DISEASESTATE,SAN_LOSSOFSUBFAT,SAN_PRESENCEOEDEMA,SAD_DATETIME,SAC_MHCODE) VALUES ( "
            Sqlstr &= "? ,"                        'Sac_Slno
            Sqlstr &= "?,"                        'pt_no
            Sqlstr &= "?,"                             'Do_code
            Sqlstr &= "?, "                        'Ipno
            Sqlstr &= "?, "                          'Vscslno
            Sqlstr &= "?, "
            Sqlstr &= "sysdate,"
            Sqlstr &= "? ,"
            Sqlstr &= "?,"
            Sqlstr &= "?,"
            Sqlstr &= "?, "
            Sqlstr &= "?, "
            Sqlstr &= "?, "
            Sqlstr &= "?,"
            Sqlstr &= "to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
            Sqlstr &= "?"

            Sqlstr &= ")"
            objCmd.CommandText = Sqlstr
            AddParam(objCmd, Subglobal.sac_slno)
            AddParam(objCmd, Subglobal.PT_No)
            AddParam(objCmd, Subglobal.Do_Code)
            AddParam(objCmd, Subglobal.IP_NO)
            AddParam(objCmd, Subglobal.VSC_SLNO)
            AddParam(objCmd, Subglobal.US_Code)
            ' Each score is turned into text with CStr and bound as a string, like every other
            ' parameter here.
            AddParam(objCmd, CStr(Subglobal.SAN_WEIGHTCHANGE))
            AddParam(objCmd, CStr(Subglobal.SAN_CHANGEFOOD))
            AddParam(objCmd, CStr(Subglobal.SAN_GISYMPTOM))
            AddParam(objCmd, CStr(Subglobal.SAN_FUNCSTATUS))
            AddParam(objCmd, CStr(Subglobal.SAN_DISEASESTATE))
            AddParam(objCmd, CStr(Subglobal.SAN_LOSSOFSUBFAT))
            AddParam(objCmd, CStr(Subglobal.SAN_PRESENCEOEDEMA))
            ' The date is formatted with the invariant culture so the slashes stay literal and the
            ' day comes first. For example, 5 March 2024 becomes "05/03/2024", which to_date reads
            ' as day 05, month 03.
            AddParam(objCmd, Subglobal.sac_date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            AddParam(objCmd, Subglobal.mh_code)
            objCmd.ExecuteNonQuery()

            objTrans.Commit()
            objConn.Close()
            Save = True
        Catch ex As Exception
            ' objTrans is only set once the connection has opened, so this check skips the
            ' rollback when the failure happened before BeginTransaction.
            If objTrans IsNot Nothing Then objTrans.Rollback()
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Save = False
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the scores of the row found by sac_slno and resets SAD_EDDATE to the server time.
    ''' PT_NO, SAD_DATETIME and SAC_MHCODE are not part of the SET list, so they keep their inserted
    ''' values.
    ''' </summary>
    Public Function Update(ByVal Subglobal As SubGlobalAssessScoreDto) As Boolean

        Dim objTrans As OleDb.OleDbTransaction
        Dim objSettings As New AppSettings
        Dim objComn As ClassDbFunctions
        Dim Sqlstr As String = ""
        Dim onlyTax As String = ""

        Dim objConn As New OleDb.OleDbConnection
        Dim objCmd As New OleDb.OleDbCommand
        objComn = New ClassDbFunctions

        Try

            objConn.ConnectionString = objSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn
            objTrans = objConn.BeginTransaction
            objCmd.Transaction = objTrans

            Sqlstr = " Update SubGlobalAssessScore set "
            Sqlstr = Sqlstr & "DO_CODE=?,"
            Sqlstr = Sqlstr & "IP_NO=?, "
            Sqlstr = Sqlstr & "VSC_SLNO=?, "
            Sqlstr = Sqlstr & "US_CODE=?, "
            Sqlstr = Sqlstr + "SAD_EDDATE=sysdate,"
            Sqlstr = Sqlstr + "SAN_WEIGHTCHANGE=? ,"
            Sqlstr = Sqlstr + "SAN_CHANGEFOOD=?,"
            Sqlstr = Sqlstr + "SAN_GISYMPTOM=?,"
            Sqlstr = Sqlstr & "SAN_FUNCSTATUS=?, "
            Sqlstr = Sqlstr & "SAN_DISEASESTATE=?, "
            Sqlstr = Sqlstr & "SAN_LOSSOFSUBFAT=?, "
            Sqlstr = Sqlstr & "SAN_PRESENCEOEDEMA=?"
            ' The serial is the only key used, so its AddParam call must stay last to line up with
            ' this final "?".
            Sqlstr = Sqlstr & " where  SAC_Slno=?"
            objCmd.CommandText = Sqlstr
            AddParam(objCmd, Subglobal.Do_Code)
            AddParam(objCmd, Subglobal.IP_NO)
            AddParam(objCmd, Subglobal.VSC_SLNO)
            AddParam(objCmd, Subglobal.US_Code)
            AddParam(objCmd, CStr(Subglobal.SAN_WEIGHTCHANGE))
            AddParam(objCmd, CStr(Subglobal.SAN_CHANGEFOOD))
            AddParam(objCmd, CStr(Subglobal.SAN_GISYMPTOM))
            AddParam(objCmd, CStr(Subglobal.SAN_FUNCSTATUS))
            AddParam(objCmd, CStr(Subglobal.SAN_DISEASESTATE))
            AddParam(objCmd, CStr(Subglobal.SAN_LOSSOFSUBFAT))
            AddParam(objCmd, CStr(Subglobal.SAN_PRESENCEOEDEMA))
            AddParam(objCmd, Subglobal.sac_slno)
            ' The count of affected rows is not read, so a sac_slno that matches no row still
            ' commits and returns True.
            objCmd.ExecuteNonQuery()

            objTrans.Commit()
            objConn.Close()
            Update = True
        Catch ex As Exception
            If objTrans IsNot Nothing Then objTrans.Rollback()
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Update = False
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the score columns of the table, optionally narrowed by sFilter. On any error it
    ''' returns Nothing rather than an empty table, so callers must check for Nothing.
    ''' </summary>
    Public Function GetSubglobalAssessment(Optional ByVal sFilter As String = "") As DataTable

        Dim oCommand As New OleDb.OleDbCommand
        Dim oConnection As New OleDb.OleDbConnection
        Dim oSettings As New AppSettings
        Dim Sqlstr As String = ""
        Dim Subglobal As DataTable
        Dim oSubglobal As New DataTable

        Try

            oConnection.ConnectionString = oSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection


            Sqlstr = " SELECT "
            Sqlstr = Sqlstr & "  SAC_Slno,"
            Sqlstr = Sqlstr & " SAD_EDDATE,"
            Sqlstr = Sqlstr & " SAN_WEIGHTCHANGE,"
            Sqlstr = Sqlstr & " SAN_CHANGEFOOD,"
            Sqlstr = Sqlstr & " SAN_GISYMPTOM,"
            Sqlstr = Sqlstr & " SAN_FUNCSTATUS,"
            Sqlstr = Sqlstr & " SAN_DISEASESTATE,"
            Sqlstr = Sqlstr & " SAN_LOSSOFSUBFAT,"
            Sqlstr = Sqlstr & "  SAN_PRESENCEOEDEMA"
            Sqlstr = Sqlstr & " FROM "
            Sqlstr = Sqlstr & " SubGlobalAssessScore"
            ' The filter text is appended after WHERE as written, with no parameters. For example,
            ' "PT_NO='P1'" gives "... FROM SubGlobalAssessScore WHERE PT_NO='P1'". A blank or
            ' all-space filter returns every row. A Nothing filter fails on Trim inside the Try
            ' block, so the method returns Nothing.
            If sFilter.Trim <> "" Then
                Sqlstr = Sqlstr & " WHERE "
                Sqlstr = Sqlstr & "" & sFilter.Trim & ""
            End If

            oCommand.CommandText = Sqlstr
            Using oReader As OleDb.OleDbDataReader = oCommand.ExecuteReader
                oSubglobal.Load(oReader)
            End Using
            Subglobal = oSubglobal
        Catch ex As Exception
            oSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Subglobal = Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

        Return Subglobal
    End Function
    ''' <summary>
    ''' Builds the data for a printed assessment: score rows joined with patient, doctor, department
    ''' and salutation details, limited to one patient and one doctor. The type argument picks
    ''' whether visitorIpno is matched against the inpatient or the visit column.
    ''' </summary>
    Public Function GetSubglobalAssessmentPrint(ByVal ptno As String, ByVal visitorIpno As String, ByVal doccode As String, ByVal type As String) As DataTable
        Dim oCommand As New OleDb.OleDbCommand
        Dim oConnection As New OleDb.OleDbConnection
        Dim oSettings As New AppSettings
        Dim Sqlstr As String = ""
        Dim Subglobal As DataTable
        Dim oSubglobal As New DataTable


        Try

            oConnection.ConnectionString = oSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection


            Sqlstr = " SELECT "
            Sqlstr = Sqlstr & " SG.pt_no,SG.SAC_Slno,"
            Sqlstr = Sqlstr & " SG.SAD_EDDATE,"
            Sqlstr = Sqlstr & " SG.SAN_WEIGHTCHANGE,"
            Sqlstr = Sqlstr & " SG.SAN_CHANGEFOOD,"
            Sqlstr = Sqlstr & " SG.SAN_GISYMPTOM,"
            Sqlstr = Sqlstr & " SG.SAN_FUNCSTATUS,"
            Sqlstr = Sqlstr & " SG.SAN_DISEASESTATE,"
            Sqlstr = Sqlstr & " SG.SAN_LOSSOFSUBFAT,"
            Sqlstr = Sqlstr & " SG.SAN_PRESENCEOEDEMA,"
            ' The patient's salutation alias has its dots removed, then ". " and the name are
            ' added, and initcap fixes the letter case. For example, alias "Mr." with name "ABC
            ' DEF" gives "Mr. Abc Def". With no salutation, Oracle treats the null as empty,
            ' giving ". Abc Def".
            Sqlstr = Sqlstr & "initcap(replace(D.SAC_ALIAS,'.','') || '. ' ||p.PTC_PTNAME) ptname,p.ptc_sex, p.ptn_yearage,p.ptc_mobile,p.ptc_loadd1,p.ptc_loadd3,A.doc_name,"
            ' This subquery's "?" is the first mark in the statement, so doccode is added here,
            ' before the WHERE parameters. The same doccode is bound again later for SG.DO_CODE.
            Sqlstr = Sqlstr & "(SELECT initcap(replace(S.SAC_ALIAS,'.','') || '. ' ) docsal FROM Doctor d, SALUTATION s WHERE D.SA_CODE = S.SA_CODE(+) and D.do_code=?) DocSacAlias,"
            AddParam(oCommand, doccode)
            Sqlstr = Sqlstr & "nvl(C.DPC_DESC,'') department,"
            Sqlstr = Sqlstr & " nvl(C.DPC_DPTYPE,'D') DocDpType,"
            Sqlstr = Sqlstr & " nvl(A.doc_qual,'') docqual,"
            Sqlstr = Sqlstr & " nvl(D.SAC_ALIAS,'.') PatSacAlias,"
            Sqlstr = Sqlstr & " nvl(p.ptc_email,'')email,nvl(p.ptd_dob,'') dob,nvl(p.ptc_prphone,'') hphone "
            Sqlstr = Sqlstr & "  FROM "
            Sqlstr = Sqlstr & " SubGlobalAssessScore SG"
            ' Patient and doctor are inner joins, so a score row whose patient or doctor is
            ' missing is dropped. Speciality, department and salutation are (+) outer joins, so
            ' their absence only gives the nvl defaults, such as 'D' for DocDpType and '.' for
            ' PatSacAlias.
            Sqlstr = Sqlstr & ",PATIENT P,DOCTOR A, Speciality B,DepartMent C,salutation D"
            Sqlstr = Sqlstr & " WHERE "
            Sqlstr = Sqlstr & " SG.PT_NO=P.PT_NO AND SG.DO_CODE=A.DO_CODE AND"
            Sqlstr = Sqlstr & " A.SP_CODE = B.SP_CODE(+) "
            Sqlstr = Sqlstr & " and B.DP_CODE=C.DP_CODE(+)"
            Sqlstr = Sqlstr & " AND P.SA_CODE = D.SA_CODE(+) "


            Sqlstr = Sqlstr & " AND SG.PT_NO= ? "
            AddParam(oCommand, ptno)
            Sqlstr = Sqlstr & " AND SG.DO_CODE= ?"
            AddParam(oCommand, doccode)

            ' The comparison is case-sensitive. Only "IP" or "OP" adds a filter on the visit; any
            ' other value returns all rows for that patient and doctor.
            If type = "IP" Then
                Sqlstr = Sqlstr & " AND  SG.IP_NO =? "
                AddParam(oCommand, visitorIpno)
            ElseIf type = "OP" Then
                Sqlstr = Sqlstr & " AND  SG.VSC_SLNO =? "
                AddParam(oCommand, visitorIpno)
            End If


            oCommand.CommandText = Sqlstr
            Using oReader As OleDb.OleDbDataReader = oCommand.ExecuteReader
                oSubglobal.Load(oReader)
            End Using
            Subglobal = oSubglobal
        Catch ex As Exception
            oSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' A failed query returns Nothing, as in GetSubglobalAssessment, and the error has
            ' already been logged.
            Subglobal = Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

        Return Subglobal
    End Function
End Class
