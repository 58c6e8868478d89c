Partial Public Class NurseStationDAL

    ''' <summary>
    ''' Saves a nurse's assessment of an inpatient as a new entry: an assessment without a serial
    ''' (ipnSlno 0) gets the next IPN_SLNO, and every save adds the next count (IPN_CNT) of that
    ''' serial, so earlier entries stay as history. The entry goes to IPNURSEASSESSMENT and its pain
    ''' lines to IPNurseAssessmentPain, as GetNurseAssessments and GetIPPainAssessments read them.
    ''' The DTO carries back the serial and count. One transaction; False after a logged failure.
    ''' </summary>
    Public Function SaveIpAssessments(ByVal NSipassessments As Cylaza.Sysatro.CAS.Core.NsipassessmentDto, Optional ByVal callFrom As String = "", Optional ByVal IPNS_showallentry As String = "") As Boolean
        Dim oConfig As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oConn As New OleDb.OleDbConnection
        Dim oTrans As OleDb.OleDbTransaction = Nothing
        Try
            sClinicalUser = oConfig.GetClinicalUser()
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            With NSipassessments
                Dim sHoCode As String = IIf(.Ho_code & "" = "", System.Web.HttpContext.Current.Session("HoCode") & "", .Ho_code)
                Dim sUser As String = IIf(.UserCode & "" = "", System.Web.HttpContext.Current.Session("UserCode") & "", .UserCode)
                If .ipnSlno = 0 Then
                    oCmd.CommandText = "SELECT NVL(MAX(IPN_SLNO),0) + 1 FROM " & sClinicalUser & "IPNURSEASSESSMENT"
                    .ipnSlno = CInt(oCmd.ExecuteScalar())
                End If
                .IpnCnt = OPBillDAL.OpBillSql(oCmd, "SELECT NVL(MAX(IPN_CNT),0) + 1 FROM " & sClinicalUser & "IPNURSEASSESSMENT WHERE IPN_SLNO = ?", .ipnSlno).ExecuteScalar().ToString
                OPBillDAL.OpBillSql(oCmd, "INSERT INTO " & sClinicalUser & "IPNURSEASSESSMENT (IPN_SLNO, IPN_CNT, PT_NO, IP_NO, DO_CODE, US_CODE, MH_CODE, IPC_PAIN, IPN_PAINSCORE, IPD_ENTDATE) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, SYSDATE)",
                                    .ipnSlno, .IpnCnt, .PatientNo, .IpNo, .DocCode, sUser, sHoCode, .Pain, .PAIN_SCORE).ExecuteNonQuery()
                Dim nOrder As Integer = 0
                For Each oPain As Cylaza.Sysatro.CAS.Core.IpNurseAssesPain In .LstIpNursePain
                    nOrder += 1
                    OPBillDAL.OpBillSql(oCmd, "INSERT INTO " & sClinicalUser & "IPNurseAssessmentPain (IPN_SLNO, IPN_CNT, IPN_ORDER, IPC_LOCATION, IPC_INTENSITY, IPC_FREQUENCY, NCH_CODE, IPC_DURATION, IPC_RADIATION, " &
                                        "IPC_INTERVENTION, NA_CODE, MH_CODE, US_CODE, IPD_EDDATE) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, SYSDATE)",
                                        .ipnSlno, .IpnCnt, IIf(oPain.IPN_ORDER > 0, oPain.IPN_ORDER, nOrder), oPain.NpLocation, oPain.NpIntensity, oPain.NpFrequency, oPain.NCHCode,
                                        oPain.NpDuration, oPain.NPRadiation, oPain.NpINTERVENTION, oPain.NACode, sHoCode, IIf(oPain.UserCode & "" = "", sUser, oPain.UserCode)).ExecuteNonQuery()
                Next
            End With
            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name &
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

End Class
