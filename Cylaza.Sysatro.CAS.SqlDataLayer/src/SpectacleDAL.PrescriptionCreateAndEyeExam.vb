Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class SpectacleDAL

#Region "Create"
  ''' <summary>
  ''' Creates a spectacle prescription: a new eye_examination row (next EYE_CODE, set on the DTO,
  ''' status 'P') holding the prescription columns that Save updates and GetSpectaclePrescription
  ''' reads; Type "Old" writes the signed layout (SPHRIGHT_PLUS, SP_RIGHT_VAL, ...) as Save does,
  ''' any other Type the eec_ layout. As in Save, an out-patient visit without a consultation
  ''' gets one first (OpConsultDAL.Save), in the same transaction; for an in-patient the key of
  ''' _IpConsultDto is stored. _from is not used. False after rollback and logging on failure.
  ''' </summary>
  Public Function Create(ByVal _spDto As SpectacleDto, ByVal _OpConsultDto As OpConsultDto, Optional ByVal _from As String = "", Optional ByVal _Pagefrom As String = "", Optional ByVal Type As String = "", Optional ByVal _IpConsultDto As IPConsultDto = Nothing) As Boolean
    Return OPBillDAL.SaveInTransaction("SpectacleDAL", "Create", Sub(oDbCommand As OleDbCommand)
      Dim sSql As String = ""
      sClinicalUser = New AppSettings().GetClinicalUser()
      With _spDto
        Dim opnKey As Object = EyeConsultKey(.Pat_type, .VisitSlNo, .ptno, .docode, .opn_key, _OpConsultDto, _IpConsultDto, _Pagefrom, oDbCommand.Connection, oDbCommand.Transaction)
        .eye_code = NextEyeCode(oDbCommand)
        If Type = "Old" Then
          sSql = "INSERT INTO " & sClinicalUser & "eye_examination (SPHRIGHT_PLUS,SP_RIGHT_VAL,CYLRIGHT_PLUS,CYL_RIGHT_VAL,CYL_RIGHT_AXIS,NEAR_RIGHT_PLUS,RIGHT_NEAR,"
          sSql = sSql & "SPHLEFT_PLUS,SP_LEFT_VAL,CYLLEFT_PLUS,CYL_LEFT_VAL,CYL_LEFT_AXIS,NEAR_LEFT_PLUS,LEFT_NEAR,eec_dvrVision,eec_nvrVision,eec_dvlVision,eec_nvlVision,"
          AddSigned(oDbCommand, .sphdvR_value) : AddSigned(oDbCommand, .cyldvR_value) : EyeParam(oDbCommand, .AxisDVR) : AddSigned(oDbCommand, .sphnvR_value)
          AddSigned(oDbCommand, .sphdvL_value) : AddSigned(oDbCommand, .cyldvL_value) : EyeParam(oDbCommand, .AxisDVL) : AddSigned(oDbCommand, .sphnvL_value)
          EyeParam(oDbCommand, .visionDVR) : EyeParam(oDbCommand, .visionNVR) : EyeParam(oDbCommand, .visionDVL) : EyeParam(oDbCommand, .visionNVL)
          sSql = sSql & "eec_IncreaseFact,eec_Bifocals,eec_Advice,eec_ipd,eec_Tint,EYE_CODE,PT_NO,VSC_SLNO,IP_NO,DO_CODE,PAT_TYPE,OPN_KEY,US_CODE,EYC_MHCODE,EYE_DATE,EYE_EDDATE,EEC_STATUS) "
          sSql = sSql & "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,SYSDATE,SYSDATE,'P')"
        Else
          sSql = "INSERT INTO " & sClinicalUser & "eye_examination (eec_dvrsph,eec_dvrcyl,een_dvrAxis,eec_dvrVision,eec_nvrsph,eec_nvrcyl,een_nvrAxis,eec_nvrVision,"
          sSql = sSql & "eec_dvlsph,eec_dvlcyl,een_dvlAxis,eec_dvlVision,eec_nvlsph,eec_nvlcyl,een_nvlAxis,eec_nvlVision,"
          For Each v As String In New String() {.sphdvR_value, .cyldvR_value, .AxisDVR, .visionDVR, .sphnvR_value, .cylnvR_value, .AxisNVR, .visionNVR,
                                                .sphdvL_value, .cyldvL_value, .AxisDVL, .visionDVL, .sphnvL_value, .cylnvL_value, .AxisNVL, .visionNVL}
            EyeParam(oDbCommand, v)
          Next
          sSql = sSql & "eec_IncreaseFact,eec_Bifocals,eec_Advice,eec_ipd,eec_Tint,EYE_CODE,PT_NO,VSC_SLNO,IP_NO,DO_CODE,PAT_TYPE,OPN_KEY,US_CODE,EYC_MHCODE,EYE_DATE,EYE_EDDATE,EEC_STATUS) "
          sSql = sSql & "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,SYSDATE,SYSDATE,'P')"
        End If
        For Each v As Object In New Object() {.IncrFactor, .Bifical, .Advice, .IPD, .Tint, .eye_code, .ptno, If(.Pat_type = "I", Nothing, .VisitSlNo),
                                              If(.Pat_type = "I", .IPNo, Nothing), .docode, .Pat_type, opnKey, .us_code, If(CType(_spDto, DTO).MultiHospitalCode, HttpContext.Current.Session("HoCode"))}
          EyeParam(oDbCommand, v)
        Next
      End With
      oDbCommand.CommandText = sSql
      oDbCommand.ExecuteNonQuery()
    End Sub)
  End Function

  ''' <summary>
  ''' Creates an eye examination: a new eye_examination row (next EYE_CODE, set on the DTO) with
  ''' the columns UpdateEyeExamination updates, for the visit (VSC_SLNO) or, for PAT_TYPE "I",
  ''' the admission (IP_NO). The consultation is found or created as in Create. With _Pagefrom
  ''' "CD" the user goes to EYC_USCODE, else to US_CODE. False after rollback and logging.
  ''' </summary>
  Public Function SaveEyeExam(ByVal _spDto As EyeExamination, ByVal _OpConsultDto As OpConsultDto, Optional ByVal _from As String = "", Optional ByVal _Pagefrom As String = "", Optional ByVal _IpConsultDto As IPConsultDto = Nothing) As Boolean
    Return OPBillDAL.SaveInTransaction("SpectacleDAL", "SaveEyeExam", Sub(oDbCommand As OleDbCommand)
      Dim sSql As String = ""
      sClinicalUser = New AppSettings().GetClinicalUser()
      With _spDto
        Dim opnKey As Object = EyeConsultKey(.PAT_TYPE, .VSC_Slno, .PtNo, .DoCode, Nothing, _OpConsultDto, _IpConsultDto, _Pagefrom, oDbCommand.Connection, oDbCommand.Transaction)
        .eye_code = NextEyeCode(oDbCommand).ToString()
        sSql = "INSERT INTO " & sClinicalUser & "eye_examination (PL_RIGHT,FCIMP_RIGHT,FCIMP_VALUE_RIGHT,HMCF_RIGHT,VA_RIGHT_WG,VA_RIGHT_WOG,VA_RIGHT_WPH,VA_RIGHT_WPG,"
        sSql = sSql & "SPHRIGHT_PLUS,SP_RIGHT_VAL,CYLRIGHT_PLUS,CYL_RIGHT_VAL,CYL_RIGHT_AXIS,NEAR_RIGHT_PLUS,RIGHT_NEAR,IOP_RIGHT,ANT_RIGHT_STATUS,ANT_RIGHT_REMARK,"
        sSql = sSql & "RTYPE,RTYPE_SUB,MAK_RIGHT,MACULA_DIAG_RIGHT,VIT_HEMMORAGE_RIGHT,RET_DETACHEMENT_RIGHT,CUP_RIGHT,DISC_RIGHT,RETINA_DIAG_RIGHT,"
        sSql = sSql & "PL_LEFT,FCIMP_LEFT,FCIMP_VALUE_LEFT,HMCF_LEFT,VA_LEFT_WG,VA_LEFT_WOG,VA_LEFT_WPH,VA_LEFT_WPG,SPHLEFT_PLUS,SP_LEFT_VAL,CYLLEFT_PLUS,"
        sSql = sSql & "CYL_LEFT_VAL,CYL_LEFT_AXIS,NEAR_LEFT_PLUS,LEFT_NEAR,IOP_LEFT,ANT_LEFT_STATUS,CUP_LEFT,DISC_LEFT,ANT_LEFT_REMARK,MAK_LEFT,MACULA_DIAG_LEFT,"
        sSql = sSql & "VIT_HEMMORAGE_LEFT,RET_DETACHEMENT_LEFT,LTYPE,LTYPE_SUB,RETINA_DIAG_LEFT,"
        sSql = sSql & "EYE_CODE,PT_NO,VSC_SLNO,IP_NO,DO_CODE,PAT_TYPE,OPN_KEY," & If(_Pagefrom <> "CD", "US_CODE", "EYC_USCODE") & ",EYC_MHCODE,EYE_DATE,EYE_EDDATE,EEC_STATUS) VALUES ("
        sSql = sSql & "?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,"
        sSql = sSql & "?,?,?,?,?,?,?,?,?,SYSDATE,SYSDATE,'P')"
        For Each v As Object In New Object() {.PL_RIGHT, .FCIMP_RIGHT, .FCIMP_VALUE_RIGHT, .HMCF_RIGHT, .VA_RIGHT_WG, .VA_RIGHT_WOG, .VA_RIGHT_WPH, .VA_RIGHT_WPG,
                                              .SPHRIGHT_PLUS, .SP_RIGHT_VAL, .CYLRIGHT_PLUS, .CYL_RIGHT_VAL, .CYL_RIGHT_AXIS, .NEAR_RIGHT_PLUS, .RIGHT_NEAR, .IOP_RIGHT, .ANT_RIGHT_STATUS, .ANT_RIGHT_REMARK,
                                              .RTYPE, .RTYPE_SUB, If(.MACULARIGHT, "Y", "N"), .MACULA_DIAG_RIGHT, .VIT_HEMMORAGE_RIGHT, .RET_DETACHEMENT_RIGHT, .CUP_RIGHT, .DISC_RIGHT, .RETINA_DIAG_RIGHT,
                                              .PL_LEFT, .FCIMP_LEFT, .FCIMP_VALUE_LEFT, .HMCF_LEFT, .VA_LEFT_WG, .VA_LEFT_WOG, .VA_LEFT_WPH, .VA_LEFT_WPG, .SPHLEFT_PLUS, .SP_LEFT_VAL, .CYLLEFT_PLUS,
                                              .CYL_LEFT_VAL, .CYL_LEFT_AXIS, .NEAR_LEFT_PLUS, .LEFT_NEAR, .IOP_LEFT, .ANT_LEFT_STATUS, .CUP_LEFT, .DISC_LEFT, .ANT_LEFT_REMARK, If(.MACULALEFT, "Y", "N"), .MACULA_DIAG_LEFT,
                                              .VIT_HEMMORAGE_LEFT, .RET_DETACHEMENT_LEFT, .LTYPE, .LTYPE_SUB, .RETINA_DIAG_LEFT,
                                              .eye_code, .PtNo, If(.PAT_TYPE = "I", Nothing, .VSC_Slno), If(.PAT_TYPE = "I", .ipno, Nothing), .DoCode, .PAT_TYPE, opnKey, .UserCode,
                                              If(.MultiHospitalCode, HttpContext.Current.Session("HoCode"))}
          EyeParam(oDbCommand, v)
        Next
      End With
      oDbCommand.CommandText = sSql
      oDbCommand.ExecuteNonQuery()
    End Sub)
  End Function

  ''' <summary>
  ''' The consultation key for a new examination, found or created as Save does for out-patients
  ''' (not for _Pagefrom "CD"); for in-patients the key of _IpConsultDto, else sOpnKey.
  ''' </summary>
  Private Function EyeConsultKey(ByVal patType As String, ByVal visitSlNo As String, ByVal ptNo As String, ByVal doCode As String, ByVal sOpnKey As String,
                                 ByVal _OpConsultDto As OpConsultDto, ByVal _IpConsultDto As IPConsultDto, ByVal _Pagefrom As String,
                                 ByVal oDbConnection As OleDbConnection, ByVal oTrans As OleDbTransaction) As Object
    If _Pagefrom <> "CD" AndAlso patType = "O" Then
      Dim OpContDal As New OpConsultDAL
      Dim OpContDto As OpConsultDto = OpContDal.GetOpConsultation(visitSlNo, ptNo, doCode, "N")
      If OpContDto.OpnKey = 0 Then
        OpContDto = OpContDal.Save(_OpConsultDto, oDbConnection, oTrans, "")
      End If
      Return OpContDto.OpnKey
    End If
    If patType = "I" AndAlso _IpConsultDto IsNot Nothing AndAlso _IpConsultDto.OpnKey <> 0 Then Return _IpConsultDto.OpnKey
    If String.IsNullOrEmpty(sOpnKey) Then Return Nothing
    Return sOpnKey
  End Function

  Private Function NextEyeCode(ByVal oDbCommand As OleDbCommand) As Integer
    oDbCommand.Parameters.Clear()
    oDbCommand.CommandText = "select NVL(MAX(EYE_CODE),0)+1 from " & sClinicalUser & "eye_examination"
    Return CInt(oDbCommand.ExecuteScalar())
  End Function

  ''' <summary>Adds a positional parameter; Nothing becomes NULL.</summary>
  Private Shared Sub EyeParam(ByVal oDbCommand As OleDbCommand, ByVal value As Object)
    oDbCommand.Parameters.AddWithValue("?", If(value Is Nothing, CObj(DBNull.Value), value))
  End Sub

  ''' <summary>
  ''' Adds the sign ('+', '-' or '') and the absolute value of a lens value, as Save writes the
  ''' "Old" layout; an empty value gives a NULL value.
  ''' </summary>
  Private Shared Sub AddSigned(ByVal oDbCommand As OleDbCommand, ByVal value As String)
    EyeParam(oDbCommand, If(Val(value) > 0, "+", If(Val(value) < 0, "-", "")))
    EyeParam(oDbCommand, If(String.IsNullOrEmpty(value), Nothing, CObj(Math.Abs(Convert.ToDecimal(value)))))
  End Sub
#End Region

End Class
