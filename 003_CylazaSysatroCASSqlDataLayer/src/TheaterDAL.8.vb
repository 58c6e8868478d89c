Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class TheaterDAL

    Public Function SaveResourcesAssignments(ByVal ResourseAssignList As Generic.List(Of ResourcesAssignmentDto))
        Dim AppConfig As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim trans As OleDb.OleDbTransaction
        Dim rowaffected As Integer
        Dim ErrorMsg As String = ""
        Dim AddedDetail As Boolean = False

        con.ConnectionString = AppConfig.GetConnectionString
        con.Open()
        cmd.Connection = con
        trans = con.BeginTransaction
        cmd.Transaction = trans

        Try

            For Each ResourcAssignDTO In ResourseAssignList
                Dim RsDTO As ResourcesAssignmentDto = ResourcAssignDTO
                With RsDTO
                    If Not .Saved Then
                        ErrorMsg = ""

                        ' Delete the existing resource rows for the selected theatre booking.
                        cmd.Parameters.Clear()
                        If .ResourceType = "SR" Or .ResourceType = "AN" Then
                            ErrorMsg = "     DELETE FROM THEATBOOKRESOURCESDETL "
                            ErrorMsg = ErrorMsg & "      WHERE TB_SLNO = ? AND DO_CODE = ? "
                            AddSqlTextParameter(cmd, .TheatBookSlNo)
                            AddSqlTextParameter(cmd, .DocCode)
                        Else
                            ErrorMsg = "     DELETE FROM THEATBOOKRESOURCESDETL "
                            ErrorMsg = ErrorMsg & "      WHERE TB_SLNO = ? AND NR_SLNO = ? "
                            AddSqlTextParameter(cmd, .TheatBookSlNo)
                            AddSqlTextParameter(cmd, .NurseSlNo)
                        End If

                        cmd.CommandText = ErrorMsg
                        cmd.ExecuteNonQuery()


                        '  Now insert record for selected hospital.
                        ErrorMsg = "Insert into THEATBOOKRESOURCESDETL(TB_SLNO,"
                        ErrorMsg = ErrorMsg & "  TBC_TYPE , "
                        ErrorMsg = ErrorMsg & "  DO_CODE , "
                        ErrorMsg = ErrorMsg & "  NR_SLNO , "
                        ErrorMsg = ErrorMsg & "  EQ_CODE , "
                        ErrorMsg = ErrorMsg & " TBN_ORDER , "
                        ErrorMsg = ErrorMsg & " US_CODE , "
                        ErrorMsg = ErrorMsg & " TBN_CREATEDDATE, MH_CODE,TBC_RESOURCETYPE )"
                        ErrorMsg = ErrorMsg & " VALUES(? , "
                        ErrorMsg = ErrorMsg & " ? , "
                        ErrorMsg = ErrorMsg & "  ? , "
                        ErrorMsg = ErrorMsg & "    ?  ,  "
                        ErrorMsg = ErrorMsg & "  ? , "
                        ErrorMsg = ErrorMsg & " " & .PriorityOrder & " , "
                        ErrorMsg = ErrorMsg & " ? , "
                        ErrorMsg = ErrorMsg & "   SYSDATE , "
                        ErrorMsg = ErrorMsg & "  ?,? )"
                        cmd.CommandText = ErrorMsg
                        cmd.Parameters.Clear()
                        AddSqlTextParameter(cmd, .TheatBookSlNo)
                        AddSqlTextParameter(cmd, .ResourceType)
                        AddSqlTextParameter(cmd, .DocCode)
                        AddSqlTextParameter(cmd, .NurseSlNo)
                        AddSqlTextParameter(cmd, .EquipmentCode)
                        AddSqlTextParameter(cmd, .UserCode)
                        AddSqlTextParameter(cmd, .HoCode)
                        AddSqlTextParameter(cmd, .ResourcePriority)
                        cmd.ExecuteNonQuery()

                        If GetEmergencyStatusByTbSlno(.TheatBookSlNo) = "Y" Then
                            Dim drParamForSmsAlert As DataTable = GetParamForSmsAlert()
                            If Not IsNothing(drParamForSmsAlert) AndAlso drParamForSmsAlert.Rows.Count > 0 Then
                                Dim dtBook As DataTable = GetBookingDetailsWithTbslno("'" & .TheatBookSlNo & "'", .HoCode, "", "", "")
                                If (.ResourceType = "SR" And drParamForSmsAlert.Rows(0)("SMSSURGEON") = "Y") Or (.ResourceType = "AN" And drParamForSmsAlert.Rows(0)("SMSANAES") = "Y") Then
                                    Dim dtDoctor As DataTable = GetDoctorByID(.DocCode)
                                    If (dtDoctor.Rows.Count > 0 And dtBook.Rows.Count > 0) Then
                                        If Not IsDBNull(dtDoctor.Rows(0)("DOC_MOBILE")) Then
                                            AddedDetail = CheckAndSendSMSOnResourceAssignment(dtDoctor.Rows(0)("DOC_MOBILE"), dtDoctor.Rows(0)("DOC_NAME"), dtBook.Rows(0)("TBD_DATE"), .DocCode, dtBook.Rows(0)("SugeryName"))
                                        End If
                                    End If
                                ElseIf (.ResourceType = "SN" Or .ResourceType = "CN") And drParamForSmsAlert.Rows(0)("SMSNURSE") = "Y" Then
                                    Dim dtDoctor As DataTable = GetNursesByID(.NurseSlNo)
                                    If dtDoctor.Rows.Count > 0 And dtBook.Rows.Count > 0 Then
                                        If Not IsDBNull(dtDoctor.Rows(0)("NRC_MOBILE")) Then
                                            AddedDetail = CheckAndSendSMSOnResourceAssignment(dtDoctor.Rows(0)("NRC_MOBILE"), dtDoctor.Rows(0)("nr_name"), dtBook.Rows(0)("TBD_DATE"), .NurseSlNo, dtBook.Rows(0)("SugeryName"))
                                        End If
                                    End If
                                End If
                            End If
                        End If


                    ElseIf Not .Removed Then

                        ErrorMsg = ""
                        cmd.Parameters.Clear()
                        If .ResourceType = "SR" Or .ResourceType = "AN" Then
                            ErrorMsg = "update THEATBOOKRESOURCESDETL set "
                            ErrorMsg = ErrorMsg & "TBN_ORDER = " & .PriorityOrder & ", TBC_RESOURCETYPE= ? "
                            ErrorMsg = ErrorMsg & "      WHERE TB_SLNO = ? AND TBC_TYPE = ? AND DO_CODE = ? "
                            AddSqlTextParameter(cmd, .ResourcePriority)
                            AddSqlTextParameter(cmd, .TheatBookSlNo)
                            AddSqlTextParameter(cmd, .ResourceType)
                            AddSqlTextParameter(cmd, .DocCode)
                        Else
                            ErrorMsg = "update THEATBOOKRESOURCESDETL set "
                            ErrorMsg = ErrorMsg & "TBN_ORDER = " & .PriorityOrder & "  "
                            ErrorMsg = ErrorMsg & "      WHERE TB_SLNO = ? AND TBC_TYPE = ? AND NR_SLNO = ? "
                            AddSqlTextParameter(cmd, .TheatBookSlNo)
                            AddSqlTextParameter(cmd, .ResourceType)
                            AddSqlTextParameter(cmd, .NurseSlNo)
                        End If

                        cmd.CommandText = ErrorMsg
                        cmd.ExecuteNonQuery()
                    Else
                        ErrorMsg = ""
                        cmd.Parameters.Clear()
                        If .ResourceType = "SR" Or .ResourceType = "AN" Then
                            ErrorMsg = "     DELETE FROM THEATBOOKRESOURCESDETL "
                            ErrorMsg = ErrorMsg & "      WHERE TB_SLNO = ? AND TBC_TYPE = ? AND DO_CODE = ? "
                            AddSqlTextParameter(cmd, .TheatBookSlNo)
                            AddSqlTextParameter(cmd, .ResourceType)
                            AddSqlTextParameter(cmd, .DocCode)
                        Else
                            ErrorMsg = "     DELETE FROM THEATBOOKRESOURCESDETL "
                            ErrorMsg = ErrorMsg & "      WHERE TB_SLNO = ? AND TBC_TYPE = ? AND NR_SLNO = ? "
                            AddSqlTextParameter(cmd, .TheatBookSlNo)
                            AddSqlTextParameter(cmd, .ResourceType)
                            AddSqlTextParameter(cmd, .NurseSlNo)
                        End If

                        If GetEmergencyStatusByTbSlno(.TheatBookSlNo) = "Y" Then
                            Dim drParamForSmsAlert As DataTable = GetParamForSmsAlert()
                            If Not IsNothing(drParamForSmsAlert) AndAlso drParamForSmsAlert.Rows.Count > 0 Then
                                Dim dtBook As DataTable = GetBookingDetailsWithTbslno("'" & .TheatBookSlNo & "'", .HoCode, "", "", "")
                                If (.ResourceType = "SR" And drParamForSmsAlert.Rows(0)("SMSSURGEON") = "Y") Or (.ResourceType = "AN" And drParamForSmsAlert.Rows(0)("SMSANAES") = "Y") Then
                                    Dim dtDoctor As DataTable = GetDoctorByID(.DocCode)
                                    If (dtDoctor.Rows.Count > 0 And dtBook.Rows.Count > 0) Then
                                        If Not IsDBNull(dtDoctor.Rows(0)("DOC_MOBILE")) Then
                                            AddedDetail = CheckAndSendSMSOnResourceCancel(dtDoctor.Rows(0)("DOC_MOBILE"), dtDoctor.Rows(0)("DOC_NAME"), dtBook.Rows(0)("TBD_DATE"), .DocCode, dtBook.Rows(0)("SugeryName"))
                                        End If
                                    End If
                                ElseIf (.ResourceType = "SN" Or .ResourceType = "CN") And drParamForSmsAlert.Rows(0)("SMSNURSE") = "Y" Then
                                    Dim dtDoctor As DataTable = GetNursesByID(.NurseSlNo)
                                    If dtDoctor.Rows.Count > 0 And dtBook.Rows.Count > 0 Then
                                        If Not IsDBNull(dtDoctor.Rows(0)("NRC_MOBILE")) Then
                                            AddedDetail = CheckAndSendSMSOnResourceCancel(dtDoctor.Rows(0)("NRC_MOBILE"), dtDoctor.Rows(0)("nr_name"), dtBook.Rows(0)("TBD_DATE"), .NurseSlNo, dtBook.Rows(0)("SugeryName"))
                                        End If
                                    End If
                                End If
                            End If
                        End If


                        cmd.CommandText = ErrorMsg
                        rowaffected = cmd.ExecuteNonQuery()
                    End If
                End With
            Next
            trans.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            trans.Rollback()

            AppConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    Public Function GetDoctorApprovedStatus(ByVal tbSlno As String, ByVal doCode As String, ByVal resType As String) As String

        Dim dt As New DataTable
        Dim AppConfig As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim ErrorMsg As String = ""

        Try
            con.ConnectionString = AppConfig.GetConnectionString
            con.Open()
            cmd.Connection = con

            ErrorMsg = "SELECT NVL(TBC_APPROVED,'N') TBC_APPROVED "
            ErrorMsg = ErrorMsg & "FROM THEATBOOKRESOURCESDETL "
            ErrorMsg = ErrorMsg & "WHERE THEATBOOKRESOURCESDETL.TB_SLNO = ? "
            ErrorMsg = ErrorMsg & "AND THEATBOOKRESOURCESDETL.do_code   =? "
            ErrorMsg = ErrorMsg & "AND THEATBOOKRESOURCESDETL.TBC_TYPE   = ? "
            ErrorMsg = ErrorMsg & "AND THEATBOOKRESOURCESDETL.MH_CODE   = ? "

            cmd.CommandText = ErrorMsg
            AddSqlTextParameter(cmd, tbSlno)
            AddSqlTextParameter(cmd, doCode)
            AddSqlTextParameter(cmd, resType)
            AddSqlTextParameter(cmd, HttpContext.Current.Session("HoCode"))
            Dim _result As Object = cmd.ExecuteScalar()

            Return _result

        Catch ex As Exception
            AppConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    Public Function SavePreOperativeCheckList(ByVal listPreOPCheckList As Generic.List(Of PreOperativeCheckListDTO)) As Boolean


        Dim AppConfig As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim trans As OleDb.OleDbTransaction
        Dim param As OleDbParameter
        Dim ErrorMsg As String = ""
        con.ConnectionString = AppConfig.GetConnectionString
        con.Open()
        cmd.Connection = con
        trans = con.BeginTransaction
        cmd.Transaction = trans
        Try

            For Each _dtoPreOPCheckList In listPreOPCheckList
                Dim dtoPreOPCheckList As PreOperativeCheckListDTO = _dtoPreOPCheckList
                With dtoPreOPCheckList
                    cmd.Parameters.Clear()
                    ErrorMsg = "                      SELECT COUNT (*)"
                    ErrorMsg = ErrorMsg & "    FROM THEATBOOKCHECKLISTDETL"
                    ErrorMsg = ErrorMsg & "   WHERE     TB_SLNO = ?"
                    ErrorMsg = ErrorMsg & "         AND CCN_SLNO = ?"
                    ErrorMsg = ErrorMsg & "         AND CCC_CHECKLISTID = ?"
                    ErrorMsg = ErrorMsg & "         AND MH_CODE = ?"

                    cmd.CommandText = ErrorMsg
                    AddSqlTextParameter(cmd, .TaterBookSlno.Trim)
                    AddSqlTextParameter(cmd, .QuestSlno.Trim)
                    AddSqlTextParameter(cmd, .CheckListtype.Trim)
                    AddSqlTextParameter(cmd, .MultiHospitalCode.Trim)
                    Dim result As Object = cmd.ExecuteScalar()

                    cmd.Parameters.Clear()
                    If result > 0 Then
                        ErrorMsg = "  update THEATBOOKCHECKLISTDETL set TBC_ANSWER=?,"
                        ErrorMsg = ErrorMsg & "   TBC_YESANS=?,"
                        ErrorMsg = ErrorMsg & "   TBC_NOANS=?,TBD_EDDATE=sysdate"
                        ErrorMsg = ErrorMsg & "   where TB_SLNO=? and CCN_SLNO=?"
                        ErrorMsg = ErrorMsg & "   and CCC_CHECKLISTID = ?  AND MH_CODE = ? "

                        AddSqlTextParameter(cmd, .Answer)

                        param = New OleDbParameter("?", OleDbType.VarChar)
                        param.Value = .YesAnswer.Trim
                        cmd.Parameters.Add(param)

                        param = New OleDbParameter("?", OleDbType.VarChar)
                        param.Value = .NoAnswer.Trim
                        cmd.Parameters.Add(param)

                        AddSqlTextParameter(cmd, .TaterBookSlno.Trim)
                        AddSqlTextParameter(cmd, .QuestSlno.Trim)
                        AddSqlTextParameter(cmd, .CheckListtype.Trim)
                        AddSqlTextParameter(cmd, .MultiHospitalCode.Trim())

                    Else
                        ErrorMsg = " INSERT INTO THEATBOOKCHECKLISTDETL (TB_SLNO,"
                        ErrorMsg = ErrorMsg & "                         CCN_SLNO,"
                        ErrorMsg = ErrorMsg & "                         CCC_CHECKLISTID,"
                        ErrorMsg = ErrorMsg & "                         TBD_DATE,"
                        ErrorMsg = ErrorMsg & "                         TBC_ANSWER,"
                        ErrorMsg = ErrorMsg & "                         TBC_YESANS,"
                        ErrorMsg = ErrorMsg & "                         TBC_NOANS,"
                        ErrorMsg = ErrorMsg & "                         US_CODE,"
                        ErrorMsg = ErrorMsg & "                         TBD_EDDATE,"
                        ErrorMsg = ErrorMsg & "                         MH_CODE)"
                        ErrorMsg = ErrorMsg & "      VALUES (?,"
                        ErrorMsg = ErrorMsg & "                 ?,"
                        ErrorMsg = ErrorMsg & "                 ?,"
                        ErrorMsg = ErrorMsg & "                 to_date('" & .BookDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                        ErrorMsg = ErrorMsg & "                 ?,"
                        ErrorMsg = ErrorMsg & "              ?,"
                        ErrorMsg = ErrorMsg & "             ?,"
                        ErrorMsg = ErrorMsg & "                 ?,"
                        ErrorMsg = ErrorMsg & "               sysdate,"
                        ErrorMsg = ErrorMsg & "                 ?)"

                        AddSqlTextParameter(cmd, .TaterBookSlno.Trim)
                        AddSqlTextParameter(cmd, .QuestSlno.Trim)
                        AddSqlTextParameter(cmd, .CheckListtype.Trim)
                        AddSqlTextParameter(cmd, .Answer)

                        param = New OleDbParameter("?", OleDbType.VarChar)
                        param.Value = .YesAnswer.Trim
                        cmd.Parameters.Add(param)

                        param = New OleDbParameter("?", OleDbType.VarChar)
                        param.Value = .NoAnswer.Trim
                        cmd.Parameters.Add(param)

                        AddSqlTextParameter(cmd, .UserCode.Trim)
                        AddSqlTextParameter(cmd, .MultiHospitalCode.Trim)

                    End If

                    cmd.CommandText = ErrorMsg
                    cmd.ExecuteNonQuery()

                End With

            Next
            trans.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            trans.Rollback()

            AppConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    Public Function GetCheckListGroup(ByVal ModuleCode As String, ByVal CheckListType As String, Optional ByVal _Filter As String = "") As DataTable

        Dim dt As New DataTable

        Dim AppConfig As New AppSettings

        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection

        Dim ErrorMsg As String = ""
        Try
            con.ConnectionString = AppConfig.GetConnectionString
            con.Open()
            cmd.Connection = con

            ErrorMsg = ErrorMsg & "               SELECT DISTINCT CHKLISTGROUPMAPPING.CG_CODE, initcap(CHKLISTGROUP.CGC_DESC) CGC_DESC"
            ErrorMsg = ErrorMsg & "    FROM CHKLISTGROUP, CHKLISTGROUPMAPPING, COMMONCHECKLIST"
            ErrorMsg = ErrorMsg & "   WHERE     CHKLISTGROUP.CG_CODE = CHKLISTGROUPMAPPING.CG_CODE"
            ErrorMsg = ErrorMsg & "         AND COMMONCHECKLIST.CCN_SLNO = CHKLISTGROUPMAPPING.CCN_SLNO"
            ErrorMsg = ErrorMsg & "         AND COMMONCHECKLIST.CCC_CHECKLISTID = ?"
            ErrorMsg = ErrorMsg & " and COMMONCHECKLIST.CCC_MODULECODE=?"
            ErrorMsg = ErrorMsg & "         AND COMMONCHECKLIST.CCC_STATUS = 'Y'"

            If _Filter.Trim.Length > 0 Then
                ErrorMsg = ErrorMsg & _Filter.Trim
            End If

            ErrorMsg = ErrorMsg & "     ORDER BY CGC_DESC"
            cmd.CommandText = ErrorMsg
            AddSqlTextParameter(cmd, CheckListType.Trim)
            AddSqlTextParameter(cmd, ModuleCode.Trim)

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            AppConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    Public Function GetCheckList(ByVal ModuleCode As String, ByVal BookSlno As String, ByVal CheckListType As String, Optional ByVal _Filter As String = "") As DataTable

        Dim dt As New DataTable

        Dim AppConfig As New AppSettings

        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection

        Dim ErrorMsg As String = ""
        Try
            con.ConnectionString = AppConfig.GetConnectionString
            con.Open()
            cmd.Connection = con

            ErrorMsg = "                SELECT COMMONCHECKLIST.CCN_SLNO,"
            ErrorMsg = ErrorMsg & "           CCC_DESC,"
            ErrorMsg = ErrorMsg & "           CCC_GENDERTYPE,"
            ErrorMsg = ErrorMsg & "           CCC_ANSWER,"
            ErrorMsg = ErrorMsg & "           CCC_YESQUEST,"
            ErrorMsg = ErrorMsg & "           CCC_NOQUEST,"
            ErrorMsg = ErrorMsg & "           CCN_ORDERNO,"
            ErrorMsg = ErrorMsg & "           THEATBOOKCHECKLISTDETL.TBC_ANSWER,"
            ErrorMsg = ErrorMsg & "           THEATBOOKCHECKLISTDETL.TBC_YESANS,"
            ErrorMsg = ErrorMsg & "           THEATBOOKCHECKLISTDETL.TBC_NOANS"
            ErrorMsg = ErrorMsg & "              FROM COMMONCHECKLIST,THEATBOOKCHECKLISTDETL"
            ErrorMsg = ErrorMsg & "     WHERE CCC_STATUS = 'Y' AND CCC_MODULECODE = ?"
            ErrorMsg = ErrorMsg & "     and COMMONCHECKLIST.CCN_SLNO=THEATBOOKCHECKLISTDETL.CCN_SLNO(+)"
            ErrorMsg = ErrorMsg & "and THEATBOOKCHECKLISTDETL.TB_SLNO(+)=?"
            ErrorMsg = ErrorMsg & " and THEATBOOKCHECKLISTDETL.CCC_CHECKLISTID(+)=?"
            If _Filter.Trim.Length > 0 Then
                ErrorMsg = ErrorMsg & _Filter.Trim
            End If
            ErrorMsg = ErrorMsg & "     ORDER BY CCN_ORDERNO"
            cmd.CommandText = ErrorMsg
            AddSqlTextParameter(cmd, ModuleCode.Trim)
            AddSqlTextParameter(cmd, BookSlno.Trim)
            AddSqlTextParameter(cmd, CheckListType.Trim)

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            AppConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

End Class
