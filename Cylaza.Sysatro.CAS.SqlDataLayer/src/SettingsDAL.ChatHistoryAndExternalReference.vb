' Data-access routines for chat history, external referral letters, queued SMS rows, PACS
' parameters and diabetic passport settings, all written against an Oracle schema (nvl, to_char,
' sysdate, row_number, (+) outer joins) over OleDb. Each method opens its own connection from
' AppSettings.GetConnectionString and disposes it in Finally, so no connection is shared between
' calls. Readers load a DataTable. Writers run every statement in one transaction that is
' committed at the end or rolled back on any exception. Failures are logged through SaveTextToFile
' with the method name and the current request URL. The shared field sClinicalUser is refreshed
' from GetClinicalUser before use and is prefixed directly to the Refletter table name. DbValue
' maps Nothing to DBNull for positional parameters.
#Region "Namespace"
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Reflection
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Utilities

#End Region
Partial Public Class SettingsDAL

#Region "Chat "
    ''' <summary>
    ''' Returns one page of chat messages sent to sUserCode within MhCode. The inner query numbers
    ''' rows newest first by date, the outer query keeps the first NoofChats of them, and the final
    ''' ORDER BY returns them oldest first. Passing the smallest UC_SLNO already shown as LastChatId
    ''' fetches the next older page. For example, NoofChats 100 and LastChatId 500 give up to 100 of
    ''' the latest messages with UC_SLNO below 500. On an exception the function logs the error and
    ''' falls through, returning Nothing.
    ''' </summary>
    Public Function LoadChatHistory(ByVal sUserCode As String, ByVal MhCode As String, Optional LastChatId As Long = 0, Optional NoofChats As Integer = 100) As DataTable
        Dim objSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand()
        Dim sQuery As String = ""
        Dim dt As New DataTable

        Try
            oleDbConnection.ConnectionString = objSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection

            sQuery = " Select * from ( "
            sQuery = sQuery + "   Select uc_slno, UCC_ID, row_number() over (order by UCD_DATE desc) rownumber, userchatdetl.US_CODE, UCC_TOUSCODE, UCC_MESSAGE, UCC_GROUPCHAT,  "
            ' UCD_DATE is turned into 12-hour text here. A null UCC_VIEWED is reported as 'N'. The
            ' sender's real name is preferred, with the login name used when it is null.
            sQuery = sQuery + "   to_char(UCD_DATE,'dd/mm/yyyy hh:mi:ss AM') UCD_DATE ,userchatdetl.MH_CODE, nvl(UCC_VIEWED,'N') UCC_VIEWED,nvl(users.USC_REALNAME,users.USC_NAME) USC_NAME  "
            sQuery = sQuery + "   from userchatdetl,users WHERE userchatdetl.US_CODE=users.us_code and "
            sQuery = sQuery + " UCC_TOUSCODE='" + sUserCode.Replace("'", "''") + "' and MH_CODE='" + MhCode.Replace("'", "''") + "'  "

            ' Zero, the default, means no upper bound, so the latest messages are returned.
            If LastChatId > 0 Then
                sQuery = sQuery + " and UC_SLNO<" + CStr(LastChatId)
            End If

            ' The rownumber filter must sit outside the subquery, because SQL cannot filter on a
            ' window-function alias at the level where it is computed.
            sQuery = sQuery + "  ) where rownumber<=" + CStr(NoofChats)

            sQuery = sQuery + " order by UCD_DATE,UC_SLNO"

            oleDbCommand.CommandText = sQuery

            ' The Using block closes the reader once Load has consumed it, before the connection
            ' is closed.
            Using oleDbDataReader = oleDbCommand.ExecuteReader
                dt.Load(oleDbDataReader)
            End Using
            oleDbConnection.Close()
            Return dt
        Catch ex As Exception
            ' This logging reads HttpContext.Current.Request, so it expects to run within an HTTP
            ' request.
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try

    End Function


#End Region

#Region "External Reference"
    ''' <summary>
    ''' Saves a referral letter inside one transaction. It first checks that the given hospital and
    ''' doctor codes exist and blanks any that are unknown. For each blank code it creates a new
    ''' hospital or doctor row from the supplied name. It then updates or inserts the Refletter row
    ''' keyed by Vsc_Slno and Pt_No. It returns the strings "True" or "False", not a Boolean.
    ''' </summary>
    Public Function SaveExternalReference(ByVal _ExtReferenceDto As ExtReferenceDto) As String
        Dim oleDbTransaction As OleDbTransaction
        Dim objSettings As New AppSettings
        Dim dtb As DataTable
        Dim cmd As OleDbCommand
        Dim con As OleDbConnection
        Dim nUsslno As Double
        Dim sMaxcode As String
        Dim sCode As String
        Dim sHocode As String
        Dim sDoccode As String
        Dim sQuery As String = ""
        con = New OleDbConnection
        cmd = New OleDbCommand
        dtb = New DataTable
        nUsslno = 0
        ' This is set before the Try block because the Refletter queries below are built on this
        ' prefix.
        sClinicalUser = objSettings.GetClinicalUser
        Try
            con.ConnectionString = objSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' The master inserts and the letter write share this transaction, so a failure in any
            ' of them undoes all of them.
            oleDbTransaction = con.BeginTransaction
            cmd.Transaction = oleDbTransaction
            With _ExtReferenceDto

                sQuery = "Select 1 From Refhosp Where Rh_Code = '" + Replace(.Ref_Hocode, "'", "''") + "'"

                cmd.CommandText = sQuery
                ' ExecuteScalar yields Nothing when no row matches, and CStr(Nothing) is "". A
                ' missing code therefore fails the "1" test and is cleared.
                sHocode = CStr(cmd.ExecuteScalar)
                If sHocode <> "1" Then
                    .Ref_Hocode = ""
                End If

                sQuery = "Select 1 From Refdoctor Where Do_Code = '" + Replace(.Refdo_Code, "'", "''") + "'"

                cmd.CommandText = sQuery
                sDoccode = CStr(cmd.ExecuteScalar)
                If sDoccode <> "1" Then
                    .Refdo_Code = ""
                End If

                'Save ReferredHospital
                If .Ref_Hocode = "" Then
                    ' Builds the next number from existing codes that start with the name's first
                    ' letter: characters 2 to 4 of the highest such code, plus one. For example, a
                    ' highest code of 'A012' gives Substr '012', so the result is 13. When no code
                    ' starts with that letter, Nvl supplies '000', Substr gives '00', and the
                    ' result is 1. The number text is inserted as Rh_Code exactly as returned.
                    sQuery = "Select To_Number(Substr(Nvl(Max(Rh_Code),'000'),2,3))+1 From Refhosp Where Substr(Rh_Code ,1,1) Like '" + Replace(.Ref_Hocname.Substring(0, 1), "'", "''") + "'"
                    cmd.CommandText = sQuery
                    sMaxcode = CStr(cmd.ExecuteScalar())
                    ' Substring(0, 5) needs a name of at least five characters. A shorter name
                    ' throws, and the whole save is rolled back. Us_Code comes from the session
                    ' through the positional parameter. The parameters are cleared afterwards so
                    ' the later text-only commands carry none.
                    sQuery = "Insert Into Refhosp(Rh_Code,Rhc_Desc,Rhc_Alias,Rhc_Status,Us_Code) Values ('" + sMaxcode + "','" + Replace(.Ref_Hocname, "'", "''") + "','" + Replace(_ExtReferenceDto.Ref_Hocname.Substring(0, 5), "'", "''") + "','Y',?)"
                    cmd.CommandText = sQuery
                    cmd.Parameters.AddWithValue("?", DbValue(HttpContext.Current.Session("UsCode")))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                End If

                'Saving Doctor Name
                If .Refdo_Code = "" Then
                    ' This uses the same numbering scheme as hospitals, keyed on the doctor name's
                    ' first letter. The new doctor row stores the current Ref_Hocode, which is
                    ' empty when the hospital code was cleared above.
                    sQuery = "Select To_Number(Substr(Nvl(Max(Do_Code),'000'),2,3))+1 From Refdoctor Where Substr(Do_Code ,1,1) Like '" + Replace(.Ref_Docname.Substring(0, 1), "'", "''") + "'"
                    cmd.CommandText = sQuery
                    sCode = CStr(cmd.ExecuteScalar())
                    sQuery = "Insert Into Refdoctor (Do_Code,Doc_Name,Doc_Alias,Rh_Code,Doc_Statas,Us_Code) Values ('" + sCode + "','" + Replace(.Ref_Docname, "'", "''") + "','" + Replace(.Ref_Docname.Substring(0, 5), "'", "''") + "','" + Replace(.Ref_Hocode, "'", "''") + "','Y',?)"
                    cmd.CommandText = sQuery
                    cmd.Parameters.AddWithValue("?", DbValue(HttpContext.Current.Session("UsCode")))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                End If

                ' Ref_Hocode and Refdo_Code are not reassigned after the inserts above. The letter
                ' is therefore written only when both supplied codes already existed.
                If _ExtReferenceDto.Ref_Hocode <> "" And _ExtReferenceDto.Refdo_Code <> "" Then
                    sQuery = "Select 1 From " + sClinicalUser + "Refletter Where Vsc_Slno = '" + Replace(.Vsc_Slno, "'", "''") + "' And Pt_No = '" + Replace(.Pt_No, "'", "''") + "'"

                    cmd.CommandText = sQuery

                    Dim nReturn As String = CStr(cmd.ExecuteScalar)

                    ' This is an upsert keyed on visit and patient. The update leaves Do_Code,
                    ' Reffered_By and Rlc_Mhcode as they were, while the insert sets Reffered_By
                    ' to 'Y' and stores the entering doctor and hospital code.
                    If nReturn = "1" Then

                        sQuery = "Update " + sClinicalUser + "Refletter Set Refdo_Code = '" + Replace(.Refdo_Code, "'", "''") + "',Ref_Hocode = '" + Replace(.Ref_Hocode, "'", "''") + "', Comments = '" + Replace(.Comments, "'", "''") + "',Dop = Sysdate,Ref_Mailsend = '" + Replace(.Ref_Mailsend, "'", "''") + "' Where Vsc_Slno = '" + Replace(.Vsc_Slno, "'", "''") + "' And Pt_No = '" + Replace(.Pt_No, "'", "''") + "'"

                    Else

                        sQuery = "Insert Into " + sClinicalUser + "Refletter (Vsc_Slno,Pt_No,Refdo_Code,Ref_Hocode,Comments,Do_Code,Dop,Reffered_By,Rlc_Mhcode,Ref_Mailsend) Values ('" + Replace(.Vsc_Slno, "'", "''") + "','" + Replace(.Pt_No, "'", "''") + "','" + Replace(.Refdo_Code, "'", "''") + "','" + Replace(.Ref_Hocode, "'", "''") + "','" + Replace(.Comments, "'", "''") + "','" + Replace(.Do_Code, "'", "''") + "',Sysdate,'Y','" + Replace(.MultiHospitalCode, "'", "''") + "','" + Replace(.Ref_Mailsend, "'", "''") + "')"

                    End If

                    cmd.CommandText = sQuery
                    cmd.ExecuteNonQuery()

                End If

            End With
            ' The commit is reached only when every statement above succeeded.
            oleDbTransaction.Commit()
            Return "True"
        Catch ex As Exception
            ' The null check covers failures that occur before BeginTransaction, such as Open
            ' throwing.
            If oleDbTransaction IsNot Nothing Then oleDbTransaction.Rollback()
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "False"
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads referral letters for patient ptNo. Refdoctor and Refhosp are outer-joined, so letters
    ''' with blank or unknown codes still appear with null names. Visitmast and Doctor are
    ''' inner-joined, so a letter without a matching visit or entering doctor is dropped. Results
    ''' come newest visit first.
    ''' </summary>
    Public Function GetExternalReferenceDetails(ByVal sVscslno As String, ByVal ptNo As String, Optional ByVal doCode As String = "", Optional ByVal sMode As String = "") As DataTable
        Dim objSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand()
        Dim dt As New DataTable
        Dim sQuery As String = ""

        Try
            oleDbConnection.ConnectionString = objSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection
            sClinicalUser = objSettings.GetClinicalUser


            sQuery = "Select Refletter.Vsc_Slno,Refletter.Pt_No,Refletter.Refdo_Code,Refletter.Comments, " _
                    + "Refletter.Do_Code,Dop,Reffered_By,Refdoctor.Doc_Name,Refletter.Ref_Hocode,Rhc_Desc, " _
                    + "To_Char(Visitmast.Vsd_Date,'dd/MM/yyyy') Vsd_Date,Ref_Mailsend,Doctor.Doc_Name Entdoctor " _
                    + "From " + sClinicalUser + "Refletter Refletter,Refdoctor,Refhosp,Visitmast,Doctor " _
                    + "Where Refletter.Refdo_Code = Refdoctor.Do_Code(+) " _
                    + "And Visitmast.Vsc_Slno = Refletter.Vsc_Slno " _
                    + "And Refletter.Ref_Hocode = Refhosp.Rh_Code(+) " _
                    + "And Refletter.Do_Code = Doctor.Do_Code " _
                    + "And Refletter.Pt_No = '" & Replace(ptNo, "'", "''") & "' "

            ' An empty sMode returns the letters for one episode entered by doCode. "P" returns
            ' letters from other episodes whose visit date is up to 23:59:59 of yesterday. Any
            ' other value adds no filter and returns all of the patient's letters.
            If sMode = "" Then

                'Load the current Referral Details for a selected Episode
                sQuery &= "And Refletter.Vsc_Slno = '" + Replace(sVscslno, "'", "''") + "' And Refletter.Do_Code = '" + Replace(doCode, "'", "''") + "'"

            ElseIf sMode = "P" Then

                'Load  previous Referral lists for a patient except the selected Episode

                sQuery &= "And Refletter.Vsc_Slno <> '" + Replace(sVscslno, "'", "''") + "' And Visitmast.Vsd_Date <= To_Date(To_Char(Sysdate - 1,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "

            End If

            ' The ordering applies to every mode.
            sQuery += " Order By Visitmast.Vsd_Date Desc"

            oleDbCommand.CommandText = sQuery

            Using oleDbDataReader = oleDbCommand.ExecuteReader
                dt.Load(oleDbDataReader)
            End Using
            oleDbConnection.Close()
            Return dt
        Catch ex As Exception
            ' On failure the error is logged and the function falls through, returning Nothing.
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try

    End Function
#End Region

#Region "Send SMS"

    ''' <summary>
    ''' Returns the SMS template text (sp_remarks, exposed as SMSTemplate) for service parameters
    ''' enabled with sp_execute 'Y' whose module matches MocOption and Type. A null sp_execute
    ''' counts as disabled, and no match gives an empty table. Null MocOption or Type throws on
    ''' .Replace, which is caught and logged, and the function returns Nothing.
    ''' </summary>
    Public Function GetServiceParam(ByVal MocOption As String, ByVal Type As String) As DataTable
        Dim objSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand()
        Dim sQuery As String = ""
        Dim dt As New DataTable
        Try
            oleDbConnection.ConnectionString = objSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection
            sClinicalUser = objSettings.GetClinicalUser
            sQuery = " select sp_remarks SMSTemplate,MOC_DESC,MOC_OPTION "
            sQuery = sQuery + "from serviceparam,modules "
            sQuery = sQuery + "where serviceparam.Moc_code = modules.MO_CODE and nvl(sp_execute,'N') ='Y' "
            sQuery = sQuery + "and MOC_OPTION='" & MocOption.Replace("'", "''") & "' and MOC_DESC='" & Type.Replace("'", "''") & "'"
            oleDbCommand.CommandText = sQuery
            Using oleDbDataReader = oleDbCommand.ExecuteReader
                dt.Load(oleDbDataReader)
            End Using
            oleDbConnection.Close()
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Does not send anything itself. It records one row in smscommon with SMSFLAG 'N' and the
    ''' database time, and returns True once that row is committed. Any failure rolls the row back
    ''' and returns False.
    ''' </summary>
    Public Function SendSMS(ByVal smsDto As SmsDto) As Boolean
        Dim oleDbTransaction As OleDbTransaction
        Dim objSettings As New AppSettings
        Dim dtb As DataTable
        Dim cmd As OleDbCommand
        Dim con As OleDbConnection
        Dim nUsslno As Double
        Dim sQuery As String = ""
        con = New OleDbConnection
        cmd = New OleDbCommand
        dtb = New DataTable
        nUsslno = 0
        sClinicalUser = objSettings.GetClinicalUser
        Try
            con.ConnectionString = objSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            oleDbTransaction = con.BeginTransaction
            cmd.Transaction = oleDbTransaction
            With smsDto
                ' Only the exact markers </N> and </n> become line feeds. The caller's DTO is
                ' changed, because Message is written back in place.
                .Message = Replace(.Message, "</N>", Chr(10))
                .Message = Replace(.Message, "</n>", Chr(10))

                sQuery = " Insert into smscommon (MOBILENO, MESSAGE, SMSFLAG, CREDATE, MODULECODE, REMARKS,MH_CODE ) "
                ' Message, ModuleCode and MessageType use the String.Replace method, so a null
                ' value in any of them throws and the send returns False.
                sQuery = sQuery + " Values ('" + Replace(.MobileNo, "'", "''") + "', '" + .Message.Replace("'", "''") + "','N',SYSDATE,'" + .ModuleCode.Replace("'", "''") + "','" + .MessageType.Replace("'", "''") & "','" + Replace(.MultiHospitalCode, "'", "''") + "') "
                cmd.CommandText = sQuery
                cmd.ExecuteNonQuery()
            End With
            oleDbTransaction.Commit()
            Return True
        Catch ex As Exception
            If oleDbTransaction IsNot Nothing Then oleDbTransaction.Rollback()
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region

#Region "PACS"
    ''' <summary>
    ''' Reads OPC_FIRST together with the patient-number generation mode (defaulting to 'D') and
    ''' opc_char (defaulting to 'Y') for the hospital held in Session("HOCODE"). Returns Nothing on
    ''' failure.
    ''' </summary>
    Public Function GetParamDetailsForPACS() As DataTable
        Dim objSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand()
        Dim dt As New DataTable
        Dim sQuery As String = "", HoCode As String = ""

        Try
            oleDbConnection.ConnectionString = objSettings.GetConnectionString
            oleDbConnection.Open()
            sClinicalUser = objSettings.GetClinicalUser
            oleDbCommand.Connection = oleDbConnection

            sQuery = "SELECT opparam_multi.OPC_FIRST, nvl(opparam.OPC_PATNOGENMODE,'D')OPC_PATNOGENMODE ,NVL (OPPARAM.opc_char, 'Y') opc_char "
            sQuery = sQuery & " FROM opparam,opparam_multi where mh_code=?"

            oleDbCommand.CommandText = sQuery
            ' With no HOCODE in the session, DbValue sends NULL. mh_code = NULL matches no row, so
            ' the result is an empty table rather than an error.
            oleDbCommand.Parameters.AddWithValue("?", DbValue(HttpContext.Current.Session("HOCODE")))
            Using oleDbDataReader = oleDbCommand.ExecuteReader
                dt.Load(oleDbDataReader)
            End Using

            oleDbConnection.Close()
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function
#End Region
    'diabetic passport

#Region "Diabetic Passport"
    ''' <summary>
    ''' Returns the active passport fields (a null DPC_STATUS counts as inactive) for groups of type
    ''' sType, where a null group type counts as 'D'. The procedure description is outer-joined, so
    ''' fields without PD_CODE are kept. Rows are sorted by group order, then field order. The
    ''' constant columns saved and Removed are 0 on every row. On failure it returns dt itself, not
    ''' Nothing, so callers receive a table.
    ''' </summary>
    Public Function GetDiabeticPassportSettings(ByVal sType As String) As DataTable
        Dim objSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand()
        Dim dt As New DataTable
        Dim sQuery As String = ""
        Try
            oleDbConnection.ConnectionString = objSettings.GetConnectionString
            oleDbConnection.Open()
            sClinicalUser = objSettings.GetClinicalUser
            oleDbCommand.Connection = oleDbConnection
            sQuery = " select DIABETICPASSPORTMST.DPN_SLNO,DGC_DESC , DPC_DESC, DIABETICPASSPORTMST.DGN_SLNO, DPC_STATUS, DPN_ORDER, DIABETICPASSPORTMST.PD_CODE, DPC_VITALFIELD,"
            sQuery = sQuery & " 0 saved,0 Removed,PDC_DESC,nvl(DPC_FIELDTYPE,'N') DPC_FIELDTYPE ,nvl(DPC_ResultType,'N') DPC_ResultType,DIABETICPASSPORTMST.DPC_DROPDOWNDATA,DPC_SUBDESC "
            sQuery = sQuery & " from DIABETICPASSPORTMST,DIABETICPASSPORTGRP,PRODESCRIPTION where"
            sQuery = sQuery & " DIABETICPASSPORTMST.DGN_SLNO=DIABETICPASSPORTGRP.dgn_slno "
            sQuery = sQuery & " and DIABETICPASSPORTMST.PD_CODE=PRODESCRIPTION.PD_CODE(+) "
            sQuery = sQuery & " and nvl(DPC_STATUS,'N')='Y' and nvl(DIABETICPASSPORTGRP.DGC_TYPE,'D')='" & Replace(sType, "'", "''") & "'"
            sQuery = sQuery & " order by DGN_ORDER,DPN_ORDER "
            oleDbCommand.CommandText = sQuery
            Using oleDbDataReader = oleDbCommand.ExecuteReader
                dt.Load(oleDbDataReader)
            End Using
            oleDbConnection.Close()
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return dt
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Updates each listed row by DPN_SLNO in one transaction, so one failing update rolls back
    ''' every update. An empty list commits nothing and returns True.
    ''' </summary>
    Public Function SaveDiabeticPassportMaster(ByVal _templateDtolist As List(Of DisbeticPassport)) As Boolean
        Dim oleDbCommand As New OleDbCommand()
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbTransaction As OleDbTransaction
        Dim sQuery As String
        Dim objSettings As New AppSettings
        Dim istatus As Integer = 0

        Try
            oleDbConnection.ConnectionString = objSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection
            oleDbTransaction = oleDbConnection.BeginTransaction
            oleDbCommand.Transaction = oleDbTransaction

            For Each dto In _templateDtolist
                sQuery = " update DIABETICPASSPORTMST set PD_CODE=?,DPC_VITALFIELD=?,"
                sQuery = sQuery & " US_CODE=?,DPC_ResultType=?,DPC_FIELDTYPE=?, "
                sQuery = sQuery & " DPC_DROPDOWNDATA=? "
                sQuery = sQuery & " where DPN_SLNO=?"
                oleDbCommand.CommandText = sQuery
                ' Clearing the parameters is needed because the command is reused. Without it,
                ' each pass would append seven more values to those of the previous row.
                oleDbCommand.Parameters.Clear()
                ' OleDb binds ? placeholders by position, so these additions must follow the
                ' column order of the SET list, with DPN_SLNO last.
                oleDbCommand.Parameters.AddWithValue("?", DbValue(dto.PD_CODE))
                oleDbCommand.Parameters.AddWithValue("?", DbValue(dto.DPC_VITALFIELD))
                oleDbCommand.Parameters.AddWithValue("?", DbValue(dto.US_CODE))
                oleDbCommand.Parameters.AddWithValue("?", DbValue(dto.DPC_ResultType))
                oleDbCommand.Parameters.AddWithValue("?", DbValue(dto.DPC_FIELDTYPE))
                oleDbCommand.Parameters.AddWithValue("?", DbValue(dto.DPC_DROPDOWNDATA))
                oleDbCommand.Parameters.AddWithValue("?", DbValue(dto.DPN_SLNO))
                oleDbCommand.ExecuteNonQuery()
            Next
            oleDbTransaction.Commit()
            oleDbConnection.Close()
            Return True
        Catch ex As Exception
            If oleDbTransaction IsNot Nothing Then oleDbTransaction.Rollback()
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns Nothing into DBNull.Value so the parameter is sent as SQL NULL. Every other value,
    ''' including an empty string, passes through unchanged.
    ''' </summary>
    Private Shared Function DbValue(ByVal value As Object) As Object
        If value Is Nothing Then
            Return DBNull.Value
        End If
        Return value
    End Function

#End Region
End Class
