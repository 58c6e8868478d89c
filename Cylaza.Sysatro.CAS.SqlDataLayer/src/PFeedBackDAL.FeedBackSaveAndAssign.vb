Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Saves of the patient feedback area: the form masters (FEEDBACKMASTER/FEEDBACKDETL), the
''' feedback entries (PFBMASTER/PFBDETL), the employee rights (PFROOMRIGHTS, PFOPDTYPERIGHTS,
''' PFGROUPRIGHTS) and the group remarks (PF_GROUPREMARKS), with the keys the Get methods of this
''' class read them by. Each save runs in one transaction (OPBillDAL.SaveInTransaction); on
''' failure it rolls back, logs and returns Nothing (DTO results) or False (Boolean results).
''' </summary>
Partial Public Class PFeedBackDAL

    Private Shared Function PfYN(ByVal value As Boolean) As String
        Return If(value, "Y", "N")
    End Function

    ''' <summary>Date.MinValue (not set) is written as NULL.</summary>
    Private Shared Function PfDate(ByVal value As Date) As Object
        If value = Date.MinValue Then Return DBNull.Value
        Return value
    End Function

#Region "Feed Back Form"
    ''' <summary>
    ''' Inserts the form header into FEEDBACKMASTER with the next FB_SLNO when FormSlNo is 0 and
    ''' sets FormSlNo; otherwise updates that form's name, short name and status.
    ''' </summary>
    Public Function InsertFeedBackForm(ByVal pfFormDto As FeedBackFormDto) As FeedBackFormDto
        Dim bSaved As Boolean = OPBillDAL.SaveInTransaction("PFeedBackDAL", "InsertFeedBackForm", Sub(oCmd As OleDbCommand)
            If pfFormDto.FormSlNo = 0 Then
                oCmd.CommandText = "select NVL(MAX(FB_SLNO),0)+1 from FEEDBACKMASTER"
                pfFormDto.FormSlNo = oCmd.ExecuteScalar
                oCmd.CommandText = "INSERT INTO FEEDBACKMASTER (FB_SLNO,FBC_FORMNAME,FBC_SHNAME,FBC_STATUS,US_CODE,ED_DATE) VALUES (?,?,?,?,?,SYSDATE)"
                oCmd.Parameters.AddWithValue("?", pfFormDto.FormSlNo)
                oCmd.Parameters.AddWithValue("?", If(pfFormDto.FormName, ""))
                oCmd.Parameters.AddWithValue("?", If(pfFormDto.FormShortName, ""))
                oCmd.Parameters.AddWithValue("?", PfYN(pfFormDto.FormStatus))
                oCmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("UserCode"), ""))
            Else
                oCmd.CommandText = "UPDATE FEEDBACKMASTER SET FBC_FORMNAME=?,FBC_SHNAME=?,FBC_STATUS=?,US_CODE=?,ED_DATE=SYSDATE WHERE FB_SLNO=?"
                oCmd.Parameters.AddWithValue("?", If(pfFormDto.FormName, ""))
                oCmd.Parameters.AddWithValue("?", If(pfFormDto.FormShortName, ""))
                oCmd.Parameters.AddWithValue("?", PfYN(pfFormDto.FormStatus))
                oCmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("UserCode"), ""))
                oCmd.Parameters.AddWithValue("?", pfFormDto.FormSlNo)
            End If
            oCmd.ExecuteNonQuery()
        End Sub)
        Return If(bSaved, pfFormDto, Nothing)
    End Function

    ''' <summary>
    ''' Inserts one FEEDBACKDETL row per OptionsList item under the form's FB_SLNO (the items'
    ''' own FormSlNo is not used).
    ''' </summary>
    Public Function InsertFeedBackFormDetails(ByVal pfFormDto As FeedBackFormDto) As FeedBackFormDto
        Dim bSaved As Boolean = OPBillDAL.SaveInTransaction("PFeedBackDAL", "InsertFeedBackFormDetails", Sub(oCmd As OleDbCommand)
            oCmd.CommandText = "INSERT INTO FEEDBACKDETL (FB_SLNO,GR_CODE,SG_CODE,PFOP_SLNO,FBORDER,FBC_STATUS) VALUES (?,?,?,?,?,?)"
            For Each det As FeedBackFormDetlDto In pfFormDto.OptionsList
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", pfFormDto.FormSlNo)
                oCmd.Parameters.AddWithValue("?", det.GroupID)
                oCmd.Parameters.AddWithValue("?", det.SubGroupID)
                oCmd.Parameters.AddWithValue("?", det.OptionSlNo)
                oCmd.Parameters.AddWithValue("?", det.Order)
                oCmd.Parameters.AddWithValue("?", PfYN(det.OptionStatus))
                oCmd.ExecuteNonQuery()
            Next
        End Sub)
        Return If(bSaved, pfFormDto, Nothing)
    End Function

    ''' <summary>
    ''' Updates the status and order of one FEEDBACKDETL row, found by form, group, sub-group
    ''' and option.
    ''' </summary>
    Public Function UpdateFeedBackFormDetails(ByVal pfFormDetDto As FeedBackFormDetlDto) As FeedBackFormDetlDto
        Dim bSaved As Boolean = OPBillDAL.SaveInTransaction("PFeedBackDAL", "UpdateFeedBackFormDetails", Sub(oCmd As OleDbCommand)
            oCmd.CommandText = "UPDATE FEEDBACKDETL SET FBC_STATUS=?,FBORDER=? WHERE FB_SLNO=? AND GR_CODE=? AND SG_CODE=? AND PFOP_SLNO=?"
            oCmd.Parameters.AddWithValue("?", PfYN(pfFormDetDto.OptionStatus))
            oCmd.Parameters.AddWithValue("?", pfFormDetDto.Order)
            oCmd.Parameters.AddWithValue("?", pfFormDetDto.FormSlNo)
            oCmd.Parameters.AddWithValue("?", pfFormDetDto.GroupID)
            oCmd.Parameters.AddWithValue("?", pfFormDetDto.SubGroupID)
            oCmd.Parameters.AddWithValue("?", pfFormDetDto.OptionSlNo)
            oCmd.ExecuteNonQuery()
        End Sub)
        Return If(bSaved, pfFormDetDto, Nothing)
    End Function
#End Region

#Region "Feed Back Entry"
    ''' <summary>
    ''' Inserts the feedback header into PFBMASTER with the next PFB_SLNO and sets FeedBackSlNo.
    ''' ENTER_DATE is EntryDate, or now when it is not set.
    ''' </summary>
    Public Function InsertFeedBack(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Return If(OPBillDAL.SaveInTransaction("PFeedBackDAL", "InsertFeedBack", Sub(oCmd As OleDbCommand) InsertPfbMaster(oCmd, _pfDto)), _pfDto, Nothing)
    End Function

    ''' <summary>
    ''' Inserts the answered options (FeedBackList) into PFBDETL under FeedBackSlNo and writes the
    ''' header's PSI, comment, pending and verified flags.
    ''' </summary>
    Public Function InsertFeedBackDetails(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Dim bSaved As Boolean = OPBillDAL.SaveInTransaction("PFeedBackDAL", "InsertFeedBackDetails", Sub(oCmd As OleDbCommand)
            InsertPfbDetails(oCmd, _pfDto)
            UpdatePfbMaster(oCmd, _pfDto)
        End Sub)
        Return If(bSaved, _pfDto, Nothing)
    End Function

    ''' <summary>
    ''' Updates each PFBDETL row of FeedBackList (answer, remarks, actions, action flags), found
    ''' by feedback, option, group and sub-group, and the header as InsertFeedBackDetails does.
    ''' </summary>
    Public Function UpdateFeedBackDetails(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Dim bSaved As Boolean = OPBillDAL.SaveInTransaction("PFeedBackDAL", "UpdateFeedBackDetails", Sub(oCmd As OleDbCommand)
            Dim strSql As String = "UPDATE PFBDETL SET PFB_ANSVALUE=?,PFB_REMARKS=?,PFB_ACTIONS=?,PFB_ACTIONREQ=?,PFB_ACTION_STATUS=? "
            strSql &= "WHERE PFB_SLNO=? AND PFOP_SLNO=? AND GR_CODE=? AND SG_CODE=?"
            oCmd.CommandText = strSql
            For Each det As PFeedBackDetlDto In _pfDto.FeedBackList
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", det.AnswerValue)
                oCmd.Parameters.AddWithValue("?", If(det.Remarks, ""))
                oCmd.Parameters.AddWithValue("?", If(det.Action, ""))
                oCmd.Parameters.AddWithValue("?", If(det.ActionReq, "N"))
                oCmd.Parameters.AddWithValue("?", PfYN(det.ActionStatus))
                oCmd.Parameters.AddWithValue("?", _pfDto.FeedBackSlNo)
                oCmd.Parameters.AddWithValue("?", det.OptionSlNo)
                oCmd.Parameters.AddWithValue("?", det.GroupId)
                oCmd.Parameters.AddWithValue("?", det.SubGroupId)
                oCmd.ExecuteNonQuery()
            Next
            UpdatePfbMaster(oCmd, _pfDto)
        End Sub)
        Return If(bSaved, _pfDto, Nothing)
    End Function

    ''' <summary>
    ''' Inserts the PFBMASTER row of _pfDto with the next PFB_SLNO (set on the DTO) on the
    ''' caller's command and transaction; also used by PortalUserDAL.InsertGeneralFeedBack.
    ''' </summary>
    Friend Shared Sub InsertPfbMaster(ByVal oCmd As OleDbCommand, ByVal _pfDto As PFeedBackDto)
        Dim strSql As String
        oCmd.Parameters.Clear()
        oCmd.CommandText = "select NVL(MAX(PFB_SLNO),0)+1 from PFBMASTER"
        _pfDto.FeedBackSlNo = oCmd.ExecuteScalar
        strSql = "INSERT INTO PFBMASTER (PFB_SLNO,PFBTYPE,PT_NO,IP_NO,VSC_SLNO,DO_CODE,ADMN_DATE,DISC_DATE,CONS_DATE,FB_SLNO,FBC_FORMNAME,"
        strSql &= "PSI,FBC_COMMENT,ENTER_DATE,US_CODE,MH_CODE,PFB_PENDING,PFB_VERIFIED,PFB_CLOSED,PFB_CANCELED) "
        strSql &= "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
        oCmd.CommandText = strSql
        With _pfDto
            oCmd.Parameters.AddWithValue("?", .FeedBackSlNo)
            oCmd.Parameters.AddWithValue("?", If(.FeedBackType, ""))
            oCmd.Parameters.AddWithValue("?", If(.PatientNo, ""))
            oCmd.Parameters.AddWithValue("?", If(.IPNo, ""))
            oCmd.Parameters.AddWithValue("?", If(.VisitSlNo, ""))
            oCmd.Parameters.AddWithValue("?", If(.DoctorCode, ""))
            oCmd.Parameters.AddWithValue("?", PfDate(.AdmissionDate))
            oCmd.Parameters.AddWithValue("?", PfDate(.DischargeDate))
            oCmd.Parameters.AddWithValue("?", PfDate(.ConsultingDate))
            oCmd.Parameters.AddWithValue("?", .FeedBackFormSlNo)
            oCmd.Parameters.AddWithValue("?", If(.FeedBackFormName, ""))
            oCmd.Parameters.AddWithValue("?", .PSI)
            oCmd.Parameters.AddWithValue("?", If(.Comments, ""))
            oCmd.Parameters.AddWithValue("?", If(.EntryDate = Date.MinValue, Now, .EntryDate))
            oCmd.Parameters.AddWithValue("?", If(.EntryUser, ""))
            oCmd.Parameters.AddWithValue("?", If(.HoCode, ""))
            oCmd.Parameters.AddWithValue("?", PfYN(.PendingStatus))
            oCmd.Parameters.AddWithValue("?", PfYN(.VerifyStatus))
            oCmd.Parameters.AddWithValue("?", PfYN(.ClosedStatus))
            oCmd.Parameters.AddWithValue("?", PfYN(.CancelledStatus))
        End With
        oCmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Inserts one PFBDETL row per FeedBackList item under _pfDto.FeedBackSlNo on the caller's
    ''' command and transaction; also used by PortalUserDAL.InsertGeneralFeedBack.
    ''' </summary>
    Friend Shared Sub InsertPfbDetails(ByVal oCmd As OleDbCommand, ByVal _pfDto As PFeedBackDto)
        Dim strSql As String
        strSql = "INSERT INTO PFBDETL (PFB_SLNO,PFOP_SLNO,PFC_OPTION,PFC_OPSHNAME,GR_CODE,SG_CODE,FBORDER,PFB_ANSVALUE,"
        strSql &= "PFB_REMARKS,PFB_ACTIONS,PFB_ACTIONREQ,PFB_ACTION_STATUS) VALUES (?,?,?,?,?,?,?,?,?,?,?,?)"
        oCmd.CommandText = strSql
        For Each det As PFeedBackDetlDto In _pfDto.FeedBackList
            oCmd.Parameters.Clear()
            oCmd.Parameters.AddWithValue("?", _pfDto.FeedBackSlNo)
            oCmd.Parameters.AddWithValue("?", det.OptionSlNo)
            oCmd.Parameters.AddWithValue("?", If(det.OptionName, ""))
            oCmd.Parameters.AddWithValue("?", If(det.OptionShortName, ""))
            oCmd.Parameters.AddWithValue("?", det.GroupId)
            oCmd.Parameters.AddWithValue("?", det.SubGroupId)
            oCmd.Parameters.AddWithValue("?", det.FeedBackOrder)
            oCmd.Parameters.AddWithValue("?", det.AnswerValue)
            oCmd.Parameters.AddWithValue("?", If(det.Remarks, ""))
            oCmd.Parameters.AddWithValue("?", If(det.Action, ""))
            oCmd.Parameters.AddWithValue("?", If(det.ActionReq, "N"))
            oCmd.Parameters.AddWithValue("?", PfYN(det.ActionStatus))
            oCmd.ExecuteNonQuery()
        Next
    End Sub

    Private Sub UpdatePfbMaster(ByVal oCmd As OleDbCommand, ByVal _pfDto As PFeedBackDto)
        oCmd.Parameters.Clear()
        oCmd.CommandText = "UPDATE PFBMASTER SET PSI=?,FBC_COMMENT=?,PFB_PENDING=?,PFB_VERIFIED=? WHERE PFB_SLNO=?"
        oCmd.Parameters.AddWithValue("?", _pfDto.PSI)
        oCmd.Parameters.AddWithValue("?", If(_pfDto.Comments, ""))
        oCmd.Parameters.AddWithValue("?", PfYN(_pfDto.PendingStatus))
        oCmd.Parameters.AddWithValue("?", PfYN(_pfDto.VerifyStatus))
        oCmd.Parameters.AddWithValue("?", _pfDto.FeedBackSlNo)
        oCmd.ExecuteNonQuery()
    End Sub

    ''' <summary>Marks the feedback cancelled (PFB_CANCELED='Y') with the cancelling user and date.</summary>
    Public Function CancelFeedBack(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Return SetFeedBackState(_pfDto, "UPDATE PFBMASTER SET PFB_CANCELED='Y',PFB_CANCELEDUSER=?,PFB_CANCELEDDATE=? WHERE PFB_SLNO=?", _pfDto.CancelledUser, _pfDto.CancelledDate, "CancelFeedBack")
    End Function

    ''' <summary>Marks the feedback closed (PFB_CLOSED='Y') with the closing user and date.</summary>
    Public Function CloseFeedBack(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Return SetFeedBackState(_pfDto, "UPDATE PFBMASTER SET PFB_CLOSED='Y',PFB_CLOSEDUSER=?,PFB_CLOSEDDATE=? WHERE PFB_SLNO=?", _pfDto.ClosedUser, _pfDto.ClosedDate, "CloseFeedBack")
    End Function

    Private Function SetFeedBackState(ByVal _pfDto As PFeedBackDto, ByVal strSql As String, ByVal userCode As String, ByVal stateDate As Date, ByVal methodName As String) As PFeedBackDto
        Dim bSaved As Boolean = OPBillDAL.SaveInTransaction("PFeedBackDAL", methodName, Sub(oCmd As OleDbCommand)
            oCmd.CommandText = strSql
            oCmd.Parameters.AddWithValue("?", If(userCode, ""))
            oCmd.Parameters.AddWithValue("?", If(stateDate = Date.MinValue, Now, stateDate))
            oCmd.Parameters.AddWithValue("?", _pfDto.FeedBackSlNo)
            oCmd.ExecuteNonQuery()
        End Sub)
        Return If(bSaved, _pfDto, Nothing)
    End Function

    ''' <summary>
    ''' Replaces the remark of one feedback and group in PF_GROUPREMARKS (the row GetRemarks reads).
    ''' </summary>
    Public Function InsertGroupRemarks(ByVal _pfRemarksDto As PFGroupRemarksDto) As Boolean
        Return OPBillDAL.SaveInTransaction("PFeedBackDAL", "InsertGroupRemarks", Sub(oCmd As OleDbCommand)
            oCmd.CommandText = "DELETE FROM PF_GROUPREMARKS WHERE PFB_SLNO=? AND GR_CODE=?"
            oCmd.Parameters.AddWithValue("?", _pfRemarksDto.FeedBackSlNo)
            oCmd.Parameters.AddWithValue("?", _pfRemarksDto.GroupId)
            oCmd.ExecuteNonQuery()
            oCmd.Parameters.Clear()
            oCmd.CommandText = "INSERT INTO PF_GROUPREMARKS (PFB_SLNO,GR_CODE,REMARKS) VALUES (?,?,?)"
            oCmd.Parameters.AddWithValue("?", _pfRemarksDto.FeedBackSlNo)
            oCmd.Parameters.AddWithValue("?", _pfRemarksDto.GroupId)
            oCmd.Parameters.AddWithValue("?", If(_pfRemarksDto.Remarks, ""))
            oCmd.ExecuteNonQuery()
        End Sub)
    End Function
#End Region

#Region "Employee Rights"
    ''' <summary>Replaces the beds (PFROOMRIGHTS.BD_CODE) assigned to the employee.</summary>
    Public Function AssignBedToEmployee(ByVal EmPCode As String, ByVal Beds As ArrayList) As Boolean
        Return AssignToEmployee("PFROOMRIGHTS", "BD_CODE", EmPCode, Beds, "AssignBedToEmployee")
    End Function

    ''' <summary>Replaces the OPD types (PFOPDTYPERIGHTS.OPDC_CODE) assigned to the employee.</summary>
    Public Function AssignOpdToEmployee(ByVal EmPCode As String, ByVal OpdList As ArrayList) As Boolean
        Return AssignToEmployee("PFOPDTYPERIGHTS", "OPDC_CODE", EmPCode, OpdList, "AssignOpdToEmployee")
    End Function

    ''' <summary>Replaces the groups (PFGROUPRIGHTS.GR_CODE) assigned to the employee.</summary>
    Public Function AssignGroupsToEmployee(ByVal EmPCode As String, ByVal Groups As ArrayList) As Boolean
        Return AssignToEmployee("PFGROUPRIGHTS", "GR_CODE", EmPCode, Groups, "AssignGroupsToEmployee")
    End Function

    ''' <summary>
    ''' Deletes the employee's rows of the rights table and inserts one row per list item, in
    ''' one transaction. Table and column names are fixed by the callers above.
    ''' </summary>
    Private Function AssignToEmployee(ByVal tableName As String, ByVal codeColumn As String, ByVal EmPCode As String, ByVal codes As ArrayList, ByVal methodName As String) As Boolean
        Return OPBillDAL.SaveInTransaction("PFeedBackDAL", methodName, Sub(oCmd As OleDbCommand)
            oCmd.CommandText = "DELETE FROM " & tableName & " WHERE EM_CODE=?"
            oCmd.Parameters.AddWithValue("?", If(EmPCode, ""))
            oCmd.ExecuteNonQuery()
            oCmd.CommandText = "INSERT INTO " & tableName & " (EM_CODE," & codeColumn & ") VALUES (?,?)"
            For Each code As Object In codes
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", If(EmPCode, ""))
                oCmd.Parameters.AddWithValue("?", Convert.ToString(code))
                oCmd.ExecuteNonQuery()
            Next
        End Sub)
    End Function
#End Region

End Class
