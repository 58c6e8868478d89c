' Records an inpatient doctor visit as one database transaction: the serial number read, the
' PATVISIT insert, the optional DISC_CHECK call and the IPCREDITLIMIT update share one connection,
' command and transaction. A failure at any step rolls back every earlier step. Session values
' supply the user code and, when none is passed, the head office code, so the method must run
' inside an ASP.NET request with session state. Errors are logged and reported as the string
' "False" instead of being thrown.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class InPatientVisitDAL

  ''' <summary>
  ''' Adds one daily doctor visit to PATVISIT with the next VS_SLNO, in the columns getVisitDetails
  ''' and EditPatientVisit use; VSC_CANCEL stays null (active). As EditPatientVisit does, the
  ''' discount goes through DISC_CHECK when creditLmtPntNo is given, and a credit (RpcSchem "Y")
  ''' visit's net amount is added to the admission's IPCREDITLIMIT. Returns "True" or "False".
  ''' </summary>
  Public Function insertIPVisit(ByVal InPatVisitDto As InPatientVisitDto, Optional ByVal Hocode As String = "", Optional ByVal creditLmtPntNo As String = "") As String
    Dim oleDbCmd As New OleDbCommand
    Dim oleDbCon As New OleDbConnection
    Dim oTrans As OleDbTransaction = Nothing
    Dim strSql As String = ""
    Dim appSetting As New AppSettings
    Try
      oleDbCon.ConnectionString = appSetting.GetConnectionString
      oleDbCon.Open()
      oleDbCmd.Connection = oleDbCon
      ' The transaction starts before the serial number is read, so the read, the insert and the
      ' credit update commit or roll back together.
      oTrans = oleDbCon.BeginTransaction
      oleDbCmd.Transaction = oTrans

      ' TO_NUMBER makes the maximum numeric, so "10" ranks above "9". An empty table gives 0+1 =
      ' 1, and a highest serial of 41 gives 42.
      oleDbCmd.CommandText = "SELECT NVL(MAX(TO_NUMBER(VS_SLNO)),0)+1 FROM PATVISIT"
      ' The new serial is written back into the DTO before the insert, so the caller can read it
      ' after the call.
      InPatVisitDto.VisitSlno = Convert.ToString(oleDbCmd.ExecuteScalar())

      ' Appending "" turns a missing session value into an empty string instead of Nothing.
      If Hocode = "" Then Hocode = HttpContext.Current.Session().Item("Hocode") & ""
      strSql = "INSERT INTO PATVISIT (VS_SLNO, IP_NO, PT_NO, VS_CODE, DO_CODE, VSD_DATE, VSN_RATE, VSN_DISPER, VSN_DISAMT, VSN_COPAYMENTPER, VSN_COPAYMENT, "
      strSql &= " VSC_CONSULT, OU_CODE, RPC_SCHEME, INS_SLNO, DA_CODE, DC_CODE, VSN_HOSRATE, SVC_PACKAGE, VSC_PKCODE, VSC_TAXCODE, VSN_TAXPER, "
      strSql &= " VSN_TOTTAX, VSN_TOTTAXCH, VSN_TOTTAXCR, VSC_TAXONNET, VSN_TAXSPLITPER, US_CODE, IVC_MHCODE) "
      strSql &= " VALUES (?, ?, ?, ?, ?, to_date(?,'dd/MM/yyyy hh24:mi:ss'), ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
      oleDbCmd.CommandText = strSql
      ' OLE DB binds the 29 ? markers by position, so these AddWithValue calls must stay in the
      ' same order as the 29 columns listed above.
      With InPatVisitDto
        oleDbCmd.Parameters.AddWithValue("?", .VisitSlno)
        oleDbCmd.Parameters.AddWithValue("?", DbValue(.InPatientNo))
        oleDbCmd.Parameters.AddWithValue("?", DbValue(.PatientCode))
        oleDbCmd.Parameters.AddWithValue("?", DbValue(.VisitCode))
        oleDbCmd.Parameters.AddWithValue("?", DbValue(.DoctorCode))
        ' The invariant-culture text matches the to_date mask, and HH gives the 24-hour hour that
        ' hh24 expects.
        oleDbCmd.Parameters.AddWithValue("?", .VisitDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
        oleDbCmd.Parameters.AddWithValue("?", .VisitRate)
        oleDbCmd.Parameters.AddWithValue("?", .DiscountPerecnt)
        oleDbCmd.Parameters.AddWithValue("?", .DiscountAmount)
        oleDbCmd.Parameters.AddWithValue("?", .CoPayPersent)
        oleDbCmd.Parameters.AddWithValue("?", .CoPayAmount)
        oleDbCmd.Parameters.AddWithValue("?", DbValue(.VisitConsult))
        oleDbCmd.Parameters.AddWithValue("?", DbValue(.OutletCode))
        oleDbCmd.Parameters.AddWithValue("?", DbValue(.RpcSchem))
        oleDbCmd.Parameters.AddWithValue("?", DbValue(.InsurSlNo))
        oleDbCmd.Parameters.AddWithValue("?", DbValue(.Da_Code))
        oleDbCmd.Parameters.AddWithValue("?", DbValue(.DC_Code))
        oleDbCmd.Parameters.AddWithValue("?", DbValue(.VSN_HOSRATE))
        oleDbCmd.Parameters.AddWithValue("?", DbValue(.SVC_PACKAGE))
        oleDbCmd.Parameters.AddWithValue("?", DbValue(.VSC_PKCODE))
        oleDbCmd.Parameters.AddWithValue("?", DbValue(.TaxCode))
        oleDbCmd.Parameters.AddWithValue("?", .TaxPer)
        oleDbCmd.Parameters.AddWithValue("?", .TotTax)
        oleDbCmd.Parameters.AddWithValue("?", .TotTaxCh)
        oleDbCmd.Parameters.AddWithValue("?", .TotTaxCr)
        oleDbCmd.Parameters.AddWithValue("?", DbValue(.TaxOnNet))
        oleDbCmd.Parameters.AddWithValue("?", .TaxSplitPer)
        oleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session().Item("UserCode") & "")
        oleDbCmd.Parameters.AddWithValue("?", Hocode)
      End With
      oleDbCmd.ExecuteNonQuery()
      ' Clearing stops the 29 insert parameters from being sent with the next statement on this
      ' shared command.
      oleDbCmd.Parameters.Clear()

      ' DISC_CHECK runs only when a point number is given and the discount is not zero.
      If creditLmtPntNo <> "" And InPatVisitDto.DiscountAmount <> 0 Then
        strSql = " declare"
        strSql &= "  result number;"
        strSql &= "  begin"
        ' The function's result is discarded. The second argument is fixed at 0, and the date is
        ' today's date, not the visit date.
        strSql &= "  result := DISC_CHECK(?,0,?,to_date(?,'dd/MM/yyyy'));"
        strSql &= "  end;"
        oleDbCmd.CommandText = strSql
        oleDbCmd.Parameters.AddWithValue("?", creditLmtPntNo)
        oleDbCmd.Parameters.AddWithValue("?", InPatVisitDto.DiscountAmount)
        oleDbCmd.Parameters.AddWithValue("?", Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
        oleDbCmd.ExecuteNonQuery()
        oleDbCmd.Parameters.Clear()
      End If

      ' A null InPatientNo throws here, so the Catch rolls back the insert and the method returns
      ' "False".
      If InPatVisitDto.RpcSchem = "Y" And InPatVisitDto.InPatientNo.Length > 0 Then
        Dim dtIpCreditDtls As DataTable = New ServiceEntryDAL().CheckCreditLimit(InPatVisitDto.InPatientNo.Trim)
        ' The update runs only when a credit row exists with a limit above zero.
        If Not IsNothing(dtIpCreditDtls) AndAlso dtIpCreditDtls.Rows.Count > 0 AndAlso dtIpCreditDtls.Rows(0).Item("CREDIT_LIMIT") > 0 Then
          ' Decimals are capped at 3. For example, HON_DECIMAL 2 rounds to 2 places and 4 rounds
          ' to 3.
          Dim RoundOff As Integer = Val(If(dtIpCreditDtls.Rows(0).Item("HON_DECIMAL") > 2, 3, dtIpCreditDtls.Rows(0).Item("HON_DECIMAL")))
          ' Example: 1000 already given, a rate of 500 and a discount of 50 give 1000 + 450 =
          ' 1450.
          Dim NewIpCreditGiven As Double = dtIpCreditDtls.Rows(0).Item("CREDIT_GIVEN") + (InPatVisitDto.VisitRate - InPatVisitDto.DiscountAmount)
          NewIpCreditGiven = Convert.ToDouble(Decimal.Round(CDec(NewIpCreditGiven), RoundOff))
          oleDbCmd.CommandText = " UPDATE IPCREDITLIMIT SET CREDIT_GIVEN=? WHERE IP_NO=? "
          oleDbCmd.Parameters.AddWithValue("?", NewIpCreditGiven)
          oleDbCmd.Parameters.AddWithValue("?", InPatVisitDto.InPatientNo.Trim)
          ' Throwing when no row changes rolls the whole visit back rather than committing it
          ' without its credit update.
          If oleDbCmd.ExecuteNonQuery() = 0 Then
            Throw New Exception("NO ROW UPDATED. " & oleDbCmd.CommandText)
          End If
        End If
      End If
      oTrans.Commit()
      Return "True"

    Catch ex As Exception
      If oTrans IsNot Nothing Then oTrans.Rollback()
      ' The log text reads Request.RawUrl, so outside a request this line throws from inside the
      ' Catch.
      appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return "False"
    Finally
      oleDbCmd.Dispose()
      oleDbCon.Dispose()
    End Try
  End Function

End Class
