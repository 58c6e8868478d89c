' Runs two read-only Oracle queries over OLE DB for registration screens.
' GetPendingvistRequisition returns one open visit requisition addressed to the session's HoCode
' as a DataTable, with patient, doctor and department details. GetAppointment builds
' TempRegistrationDto objects from ADVBOOKBLCK booking rows joined to their lookup tables,
' narrowed by an optional hospital code and by a condition string from GetFilterConditions. Each
' method opens its own connection and binds "?" placeholders by position, so parameters must be
' added in the same order as their placeholders appear in the text. On error each method logs
' through AppSettings.SaveTextToFile and rethrows wrapped, and the command and connection are
' disposed in Finally.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class RegistrationDAL


    ''' <summary>
    ''' Returns the requisition with the given VRQ_SLNO only while it is still open: VSC_TYPE is not
    ''' 'A', VRC_CLOSE is NULL, and VRC_CANCEL is NULL or 'P'. A row whose VSC_TYPE is NULL also
    ''' fails the &lt;&gt; 'A' test under SQL NULL rules, so it is not returned. If nothing
    ''' qualifies, the result is an empty table that still carries the selected columns.
    ''' </summary>
    Public Function GetPendingvistRequisition(ByVal vrcreqslno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd = New OleDbCommand

        Dim List As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim sqlStr As String = ""
        Try

            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sqlStr = " select     VISITREQMAST.VRQ_SLNO    , "

            sqlStr &= "              VISITREQMAST.VRD_DATE   , "


            sqlStr &= "             VISITREQMAST.PT_NO        , "
            ' initcap returns the patient name in title case under the same column name, for
            ' example "ABC DEF" becomes "Abc Def".
            sqlStr = sqlStr + "            initcap(PATIENT.PTC_PTNAME)PTC_PTNAME, "
            sqlStr &= "              VISITREQMAST.do_code     , "
            sqlStr &= "              VISITREQMAST.VRC_REQBY    ,   "
            sqlStr &= "              VISITREQMAST.VRC_REMARKS  , "
            sqlStr &= "              VISITREQMAST.VRD_VISITDATE  , "
            sqlStr &= "              VISITREQMAST.VSC_TYPE , "
            sqlStr &= "              VISITREQMAST.VRC_CANCEL   , "
            sqlStr &= "              VISITREQMAST.VRC_CLOSE   , "
            sqlStr &= "              VISITREQMAST.VSC_SLNO    ,  "
            sqlStr &= "              VISITREQMAST.US_CODE     , "
            sqlStr &= "              VISITREQMAST.VRC_CLOSEDUSCODE , "
            sqlStr &= "              VISITREQMAST.VRD_CLOSEDDATE ,VRC_MHCODE,patient.ptc_pttype, "
            ' A requisition with no premedical flag reports 'N', so callers never see NULL in
            ' VRC_PREMEDICAL.
            sqlStr &= "            nvl(VRC_PREMEDICAL,'N') VRC_PREMEDICAL, "
            sqlStr &= "            PATIENT.PTC_INHOUSE PTC_INHOUSE, "
            sqlStr &= "            patient.or_code or_code, "
            sqlStr &= "            VISITREQMAST.PK_CODE,DEPARTMENT.DPC_DESC ,DEPARTMENT.DP_CODE,DOCTOR.DOC_NAME   "
            ' The tables are listed with commas. PATIENT is joined to the requisition as an inner
            ' join, so a requisition without a matching patient is dropped. The doctor, speciality
            ' and department joins are outer joins.
            sqlStr &= "FROM    VISITREQMAST,PATIENT,doctor,speciality, department  "
            sqlStr &= "WHERE VISITREQMAST.PT_NO=PATIENT.PT_NO  "
            ' This is the first "?" in the text, so the hospital code must be added before the
            ' serial number. OLE DB ignores the "@" names and matches by position only.
            ' Convert.ToString turns a missing session value into "".
            sqlStr = sqlStr & "        AND VSC_TYPE <> 'A' and VRC_REQTOMHCODE=? "
            cmd.Parameters.AddWithValue("@hocode", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))

            ' The (+) marks make the chain from doctor to speciality to department optional. A
            ' requisition without a doctor still returns, with DOC_NAME and the department columns
            ' NULL.
            sqlStr &= "        and DOCTOR.DO_CODE(+) =VISITREQMAST.do_code "
            sqlStr &= "        and      SPECIALITY.SP_CODE (+)=  DOCTOR.SP_CODE "
            sqlStr &= "        and DEPARTMENT.DP_CODE (+)= SPECIALITY.DP_CODE "

            sqlStr &= "        AND VISITREQMAST.VRC_CLOSE IS NULL  "
            sqlStr &= "        AND (VISITREQMAST.VRC_CANCEL IS NULL OR VISITREQMAST.VRC_CANCEL = 'P' )"
            sqlStr = sqlStr & "        and VISITREQMAST.VRQ_SLNO  =? "
            ' This is the second placeholder. A Nothing serial number is bound as "".
            cmd.Parameters.AddWithValue("@vrqslno", If(vrcreqslno, ""))


            cmd.CommandText = sqlStr
            Using reader = cmd.ExecuteReader
                ' DataTable.Load takes the column names from the query, so the aliases above
                ' become the column names callers read.
                dt.Load(reader)
            End Using
            ' Closing here only releases the connection early on success. The Finally block
            ' disposes the command and connection on every path.
            cn.Close()
            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get Doctor list.", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Filters with an optional hospital code and with GetFilterConditions(_Criteria), then maps
    ''' each row into a TempRegistrationDto by column position. The result is a List, which is empty
    ''' when no booking matches.
    ''' </summary>
    Public Function GetAppointment(ByVal _Criteria As Criteria, Optional ByVal mhcode As String = "") As IEnumerable(Of TempRegistrationDto)

        Dim objAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd = New OleDbCommand
        Dim list As New List(Of TempRegistrationDto)()
        ' The condition is computed before the Try, so an exception thrown while building it is
        ' not logged by the Catch below.
        Dim condition As String = GetFilterConditions(_Criteria)
        Dim sqlStr As String = ""
        Try

            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqlStr = " SELECT BK_SLNO ApBk_SLNO, "
            sqlStr &= "       LH_CODE ApBk_LocalHospitalCode, "
            sqlStr &= "       ADVBOOKBLCK.DO_CODE ApBk_DoctorCode, "
            sqlStr &= "       PTD_DATE ApBk_AppDate, "
            sqlStr &= "       DON_TOKEN ApBk_AppToken, "
            sqlStr &= "       ADVBOOKBLCK.CS_CODE ApBk_SessionCode, "
            sqlStr &= "       PT_NO ApBk_PtNo, "
            sqlStr &= "       PTD_DATETIME ApBk_AppFrom, "
            sqlStr &= "       PTD_TODATETIME ApBk_AppTo, "
            sqlStr &= "       MH_CODE ApBk_AppHospitalCode, "
            sqlStr &= "       ADVBOOKBLCK.SA_CODE ApBk_PtSalutationCode, "
            sqlStr &= "       PTC_NAME ApBk_PtName, "
            sqlStr &= "       PTC_ADD1 ApBk_PtAddress, "
            sqlStr &= "       PTC_EMAIL ApBk_PtEmail, "
            sqlStr &= "       PTC_MOBILE ApBk_PtMobile, "
            sqlStr &= "       PTC_CONTACT ApBk_PtPhone, "
            sqlStr &= "       PTC_REMARKS ApBk_AppRemarks, "
            ' The creation time falls back to DOD_EDDATE when ADD_DATE is NULL. The column is NULL
            ' only when both are NULL.
            sqlStr &= "       NVL (ADD_DATE, ADVBOOKBLCK.DOD_EDDATE) ApBk_AppCreatedOn, "
            sqlStr &= "       ADVBOOKBLCK.US_CODE ApBk_AppUserCode, "
            sqlStr &= "       PTC_STANDBY ApBk_AppStandBy, "
            sqlStr &= "       PTC_CONFIRM ApBk_AppConfirm, "
            sqlStr &= "       ADC_CANCEL ApBk_AppCancel, "
            sqlStr &= "       ADV_CANCELREMARK ApBk_AppCancelRemark, "
            sqlStr &= "       PTC_MARK ApBk_AppArrivalMark, "
            sqlStr &= "       ADV_FROM ApBk_AppFromModule, "
            sqlStr &= "       ADV_EDDATE EditDate, "
            sqlStr &= "       OPDC_CODE ApBk_OPDCode, "
            sqlStr &= "       ADC_SEX ApBk_ADC_SEX, "
            sqlStr &= "       ADC_LOADD2 ApBk_ADC_LOADD2, "
            sqlStr &= "       ADC_LOADD3 ApBk_ADC_LOADD3, "
            sqlStr &= "       ADC_LOADD4 ApBk_ADC_LOADD4, "
            sqlStr &= "       ADC_LOPIN ApBk_ADC_LOPIN, "
            sqlStr &= "       ADC_PRADD1 ApBk_ADC_PRADD1, "
            sqlStr &= "       ADC_PRADD2 ApBk_ADC_PRADD2, "
            sqlStr &= "       ADC_PRADD3 ApBk_ADC_PRADD3, "
            sqlStr &= "       ADC_PRADD4 ApBk_ADC_PRADD4, "
            sqlStr &= "       ADC_PRPIN ApBk_ADC_PRPIN, "
            sqlStr &= "       ADD_DOB ApBk_ADD_DOB, "
            sqlStr &= "       PUN_SLNO ApBk_PUN_SLNO, "
            sqlStr &= "       ADVBOOKBLCK.OC_CODE ApBk_OC_CODE, "
            sqlStr &= "       ADVBOOKBLCK.RL_CODE ApBk_RL_CODE, "
            sqlStr &= "       ADVBOOKBLCK.MS_CODE ApBk_MS_CODE, "
            sqlStr &= "       ADVBOOKBLCK.RG_CODE ApBk_RG_CODE, "
            sqlStr &= "       ADVBOOKBLCK.NC_CODE ApBk_NC_CODE, "
            sqlStr &= "       NATIONALITY.NCC_NATION, "
            sqlStr &= "       OCCUPATION.OCC_DESC, "
            sqlStr &= "       RELIGION.RLC_DESC, "
            sqlStr &= "       REGION.RGC_DESC, "
            sqlStr &= "       MSTATUS.MSC_DESC, "
            sqlStr &= "       DOCTOR.DOC_NAME, "

            sqlStr &= "       CSESSION.CSC_DESC , DEPARTMENT.DP_CODE ,DEPARTMENT.DPC_DESC, ADVBOOKBLCK.PPN_MEMBERSLNO,  "

            sqlStr &= "       ADVBOOKBLCK.IS_CODE,IntroductionSource.IS_DESC,ADVBOOKBLCK.ADC_LOPHONE,APN_SERIALNO "
            sqlStr &= "  FROM advbookblck, "
            sqlStr &= "       nationality, "
            sqlStr &= "       occupation, "
            sqlStr &= "       religion, "
            sqlStr &= "       region, "
            sqlStr &= "       mstatus, "
            sqlStr &= "       doctor, "
            sqlStr &= "       csession, speciality, department,IntroductionSource "
            ' Every lookup join is an Oracle outer join. Bookings whose codes have no lookup row
            ' are kept, and the description columns come back NULL.
            sqlStr &= " WHERE     NATIONALITY.NC_CODE(+) = ADVBOOKBLCK.NC_CODE "
            sqlStr &= "       AND OCCUPATION.OC_CODE(+) = ADVBOOKBLCK.OC_CODE "
            sqlStr &= "       AND RELIGION.RL_CODE(+) = ADVBOOKBLCK.RL_CODE "
            sqlStr &= "       AND REGION.RG_CODE(+) = ADVBOOKBLCK.RG_CODE "
            sqlStr &= "       AND MSTATUS.MS_CODE(+) = ADVBOOKBLCK.MS_CODE "
            sqlStr &= "       AND DOCTOR.DO_CODE(+) = ADVBOOKBLCK.DO_CODE "
            sqlStr &= "       AND CSESSION.CS_CODE(+) = ADVBOOKBLCK.CS_CODE "

            sqlStr &= "     AND SPECIALITY.SP_CODE (+)=DOCTOR.SP_CODE  "
            sqlStr &= "       AND DEPARTMENT.DP_CODE (+)=SPECIALITY.DP_CODE "

            sqlStr &= "       AND IntroductionSource.IS_CODE (+)=ADVBOOKBLCK.IS_CODE "

            ' In VB, Nothing compares equal to "", so both an empty and an omitted mhcode skip the
            ' hospital filter. This is the only placeholder in the query.
            If mhcode <> "" Then
                sqlStr = sqlStr & " and mh_code=? "
                cmd.Parameters.AddWithValue("@mhcode", mhcode)
            End If

            If condition.Length > 0 Then

                ' The condition is added as literal SQL text with no parameters bound for it. It
                ' must be a complete predicate over columns of the joined tables.
                sqlStr = sqlStr & " and " & condition

            End If

            cmd.CommandText = sqlStr
            Using reader = cmd.ExecuteReader
                ' Each column is read by its ordinal, 0 to 57, in the order of the select list.
                ' Inserting or removing a column in the SELECT shifts every later index, so both
                ' lists must change together.
                While reader.Read
                    Dim _Dto As New TempRegistrationDto
                    ' GetDecimal and GetDateTime are used here without a DBNull test. A NULL
                    ' BK_SLNO or PTD_DATE would throw, and the Catch then wraps the error.
                    _Dto.ApBk_SLNO = reader.GetDecimal(0)
                    ' IIf evaluates both branches, but GetValue returns DBNull instead of
                    ' throwing, so this is safe to evaluate. The "" branch is then chosen, and the
                    ' value is converted to the property type at run time.
                    _Dto.ApBk_LocalHospitalCode = IIf(reader.IsDBNull(1), "", reader.GetValue(1))
                    _Dto.ApBk_DoctorCode = IIf(reader.IsDBNull(2), "", reader.GetValue(2))
                    _Dto.ApBk_AppDate = reader.GetDateTime(3)
                    _Dto.ApBk_AppToken = reader.GetValue(4)
                    _Dto.ApBk_SessionCode = IIf(reader.IsDBNull(5), "", reader.GetValue(5))
                    _Dto.ApBk_PtNo = IIf(reader.IsDBNull(6), "", reader.GetValue(6))
                    ' When the time range is NULL, the DTO property keeps its default value.
                    If Not reader.IsDBNull(7) Then
                        _Dto.ApBk_AppFrom = reader.GetDateTime(7)
                    End If
                    If Not reader.IsDBNull(8) Then
                        _Dto.ApBk_AppTo = reader.GetDateTime(8)
                    End If

                    _Dto.ApBk_AppHospitalCode = IIf(reader.IsDBNull(9), "", reader.GetValue(9))
                    _Dto.ApBk_PtSalutationCode = IIf(reader.IsDBNull(10), "", reader.GetValue(10))
                    _Dto.ApBk_PtName = IIf(reader.IsDBNull(11), "", reader.GetValue(11))
                    _Dto.ApBk_PtAddress = IIf(reader.IsDBNull(12), "", reader.GetValue(12))
                    _Dto.ApBk_PtEmail = IIf(reader.IsDBNull(13), "", reader.GetValue(13))
                    _Dto.ApBk_PtMobile = IIf(reader.IsDBNull(14), "", reader.GetValue(14))
                    _Dto.ApBk_PtPhone = IIf(reader.IsDBNull(15), "", reader.GetValue(15))
                    _Dto.ApBk_AppRemarks = IIf(reader.IsDBNull(16), "", reader.GetValue(16))
                    If Not reader.IsDBNull(17) Then _Dto.ApBk_AppCreatedOn = reader.GetDateTime(17)
                    _Dto.ApBk_AppUserCode = IIf(reader.IsDBNull(18), "", reader.GetValue(18))
                    _Dto.ApBk_AppStandBy = IIf(reader.IsDBNull(19), "", reader.GetValue(19))
                    _Dto.ApBk_AppConfirm = IIf(reader.IsDBNull(20), "", reader.GetValue(20))
                    _Dto.ApBk_AppCancel = IIf(reader.IsDBNull(21), "", reader.GetValue(21))
                    _Dto.ApBk_AppCancelRemark = IIf(reader.IsDBNull(22), "", reader.GetValue(22))
                    ' A missing arrival mark reads as "N" rather than "", unlike the other text
                    ' columns.
                    _Dto.ApBk_AppArrivalMark = IIf(reader.IsDBNull(23), "N", reader.GetValue(23))
                    _Dto.ApBk_AppFromModule = IIf(reader.IsDBNull(24), "", reader.GetValue(24))
                    If Not reader.IsDBNull(25) Then _Dto.EditDate = reader.GetDateTime(25)
                    _Dto.ApBk_OPDCode = IIf(reader.IsDBNull(26), "", reader.GetValue(26))
                    _Dto.ApBk_ADC_SEX = IIf(reader.IsDBNull(27), "", reader.GetValue(27))
                    _Dto.ApBk_ADC_LOADD2 = IIf(reader.IsDBNull(28), "", reader.GetValue(28))
                    _Dto.ApBk_ADC_LOADD3 = IIf(reader.IsDBNull(29), "", reader.GetValue(29))
                    _Dto.ApBk_ADC_LOADD4 = IIf(reader.IsDBNull(30), "", reader.GetValue(30))
                    _Dto.ApBk_ADC_LOPIN = IIf(reader.IsDBNull(31), "", reader.GetValue(31))
                    _Dto.ApBk_ADC_PRADD1 = IIf(reader.IsDBNull(32), "", reader.GetValue(32))
                    _Dto.ApBk_ADC_PRADD2 = IIf(reader.IsDBNull(33), "", reader.GetValue(33))
                    _Dto.ApBk_ADC_PRADD3 = IIf(reader.IsDBNull(34), "", reader.GetValue(34))
                    _Dto.ApBk_ADC_PRADD4 = IIf(reader.IsDBNull(35), "", reader.GetValue(35))
                    _Dto.ApBk_ADC_PRPIN = IIf(reader.IsDBNull(36), "", reader.GetValue(36))
                    _Dto.ApBk_ADD_DOB = IIf(reader.IsDBNull(37), "", reader.GetValue(37))
                    _Dto.ApBk_PUN_SLNO = IIf(reader.IsDBNull(38), "", reader.GetValue(38))
                    _Dto.ApBk_OC_CODE = IIf(reader.IsDBNull(39), "", reader.GetValue(39))
                    _Dto.ApBk_RL_CODE = IIf(reader.IsDBNull(40), "", reader.GetValue(40))
                    _Dto.ApBk_MS_CODE = IIf(reader.IsDBNull(41), "", reader.GetValue(41))
                    _Dto.ApBk_RG_CODE = IIf(reader.IsDBNull(42), "", reader.GetValue(42))
                    _Dto.ApBk_NC_CODE = IIf(reader.IsDBNull(43), "", reader.GetValue(43))
                    _Dto.ApBk_NATIONALITY = IIf(reader.IsDBNull(44), "", reader.GetValue(44))
                    _Dto.ApBk_OCCUP = IIf(reader.IsDBNull(45), "", reader.GetValue(45))
                    _Dto.ApBk_RELIGION = IIf(reader.IsDBNull(46), "", reader.GetValue(46))
                    _Dto.ApBk_REGION = IIf(reader.IsDBNull(47), "", reader.GetValue(47))
                    _Dto.ApBk_MARITALSTATUS = IIf(reader.IsDBNull(48), "", reader.GetValue(48))
                    _Dto.docname = IIf(reader.IsDBNull(49), "", reader.GetValue(49))
                    _Dto.sessionDesc = IIf(reader.IsDBNull(50), "", reader.GetValue(50))

                    _Dto.dpcode = IIf(reader.IsDBNull(51), "", reader.GetValue(51))
                    _Dto.department = IIf(reader.IsDBNull(52), "", reader.GetValue(52))

                    _Dto.PPN_MEMBERSLNO = IIf(reader.IsDBNull(53), "", reader.GetValue(53))

                    _Dto.IS_CODE = IIf(reader.IsDBNull(54), "", reader.GetValue(54))
                    _Dto.ISC_DESC = IIf(reader.IsDBNull(55), "", reader.GetValue(55))
                    _Dto.Adc_Lophone = IIf(reader.IsDBNull(56), "", reader.GetValue(56))

                    ' Index 57 is APN_SERIALNO, the last selected column.
                    _Dto.ApBk_Apn_Serialno = IIf(reader.IsDBNull(57), "", reader.GetValue(57))

                    ' Every DTO is filled before it is added, so the list order follows the
                    ' database row order. No ORDER BY is given, so that order is not guaranteed.
                    list.Add(_Dto)
                End While
            End Using

            cn.Close()

            Return list


        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException. The outer message carries no
            ' detail, so the logged text is where the cause is recorded.
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try
    End Function

End Class
