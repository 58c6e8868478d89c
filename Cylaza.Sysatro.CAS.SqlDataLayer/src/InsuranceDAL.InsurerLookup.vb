' Looks up active third-party administrators and insurers by name and returns them as one
' DataTable with the columns CODE, NAME, TYPE ('T' for TPAmaster rows, 'I' for insurancemaster
' rows), EMAILID, EMAILREQ, ADD1, ADD2 and PHNO, sorted by NAME. Both functions first read
' HOSPITAL.HOC_CENTRALHOSPITAL on the same command. When it is "Y", they restrict both sources to
' customers linked in CUSTOMER_MULTI to the session's HoCode. Otherwise they search every active
' row. Both need a live HttpContext with a session, log any exception and return Nothing instead
' of throwing.
Imports System.Data.OleDb
Imports FentaVo.Sysatro.CAS.Core
#Region "InsuranceDAL"

Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Does a contains-style search. The trimmed, upper-cased filter must appear anywhere in the
    ''' upper-cased name. With the default empty filter, the pattern becomes '%%', which matches
    ''' every non-null name.
    ''' </summary>
    Public Function GetInsurance(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim objAppSetting As New AppSettings
        Dim objDT As DataTable
        Dim objDB As OleDbCommand
        Dim objDC As OleDbConnection
        objDC = New OleDbConnection
        objDB = New OleDbCommand
        objDT = New DataTable
        Dim sSQL As String = ""


        Try
            ' Reads the connection string from AppSettings. A failure here or in Open falls into
            ' the Catch, so the caller gets Nothing rather than an exception.
            objDC.ConnectionString = objAppSetting.GetConnectionString()
            objDC.Open()
            objDB.Connection = objDC


            ' Runs before any parameter is added, because this command object is reused for the
            ' main query. Parameters added earlier would be sent with this parameterless scalar
            ' query.
            Dim sSql1 As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            objDB.CommandText = sSql1

            Dim isHo As Object
            ' Convert.ToString turns a missing row (Nothing) or DBNull into an empty string, so
            ' both cases take the non-central Else branch.
            isHo = Convert.ToString(objDB.ExecuteScalar())
            If isHo = "Y" Then
                sSQL += "SELECT * "
                sSQL += "FROM "
                sSQL += "  (SELECT tpa.TP_CODE CODE, "
                sSQL += "    tpa.TPA_NAME NAME, "
                sSQL += "    'T' TYPE, "
                sSQL += "    tpa.TPC_EMAIL EMAILID, "
                sSQL += "    tpa.TPC_AUTOMAIL EMAILREQ, "
                sSQL += "    tpa.TPA_ADD1 "
                sSQL += "    ||',' "
                sSQL += "    ||tpa.TPA_ADD2 ADD1, "
                sSQL += "    tpa.TPA_ADD3 ADD2, "
                sSQL += "    tpa.TPA_PHNO PHNO "
                sSQL += "  FROM TPAmaster tpa, "
                sSQL += "    CUSTOMER_MULTI cusm "
                sSQL += "  WHERE tpa.TPA_STATUS='Y' AND tpa.CU_CODE  =cusm.CU_CODE"
                ' OleDb binds '?' markers by position, not by name. Each AddWithValue must
                ' therefore follow the order of the markers in the final SQL text: HoCode, filter,
                ' HoCode, filter.
                sSQL += "  AND cusm.MH_CODE    =? "
                ' If the session has no "HoCode" entry, ToString throws NullReferenceException and
                ' the method returns Nothing through the Catch.
                objDB.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
                ' Example: a filter of "  abc " binds "ABC", which matches a TPA named "Abc
                ' Assurance" but not "Ab Co".
                sSQL += "  AND cusm.CUC_STATUS ='Y'" & " AND Upper(TPA_NAME)  LIKE '%' || ? || '%' "
                objDB.Parameters.AddWithValue("?", sFilterConditions.Trim().ToUpper)
                ' UNION ALL keeps a name that exists in both tables as two rows, told apart by
                ' TYPE. The outer SELECT * wrapper lets ORDER BY sort the combined set.
                sSQL += "  UNION ALL "
                sSQL += "  SELECT ins.IN_CODE CODE, "
                sSQL += "    ins.INC_DESC NAME, "
                sSQL += "    'I' TYPE , "
                sSQL += "    ins.INC_EMAIL EMAILID, "
                sSQL += "    ins.INC_AUTOMAIL EMAILREQ, "
                sSQL += "    ins.INC_ADD1 ADD1, "
                sSQL += "    ins.INC_ADD2 ADD2, "
                sSQL += "    ins.INC_CONTACTNO PHNO "
                sSQL += "  FROM insurancemaster ins , "
                sSQL += "    CUSTOMER_MULTI cusm "
                sSQL += "  WHERE ins.CU_CODE  =cusm.CU_CODE "
                sSQL += "  AND cusm.MH_CODE   =? "
                objDB.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
                sSQL += "  AND cusm.CUC_STATUS='Y' "
                ' The closing parenthesis ends the derived table opened by "SELECT * FROM (". The
                ' ORDER BY below applies to both halves together.
                sSQL += "  AND ins.INC_STATUS ='Y'" & " AND Upper(INC_DESC)  LIKE '%' || ? || '%' ) "
                objDB.Parameters.AddWithValue("?", sFilterConditions.Trim().ToUpper)
                sSQL += "  ORDER BY NAME"

            Else
                ' This branch has no CUSTOMER_MULTI join or HoCode parameter, so it binds only two
                ' markers: the TPA filter, then the insurer filter.
                sSQL = "SELECT * FROM  (SELECT TP_CODE CODE,TPA_NAME NAME, "
                ' For TPA rows, ADD1 is TPA_ADD1 and TPA_ADD2 joined by a comma, and ADD2 carries
                ' TPA_ADD3, so the columns line up with the insurer half's two address columns.
                sSQL += " 'T' TYPE,TPC_EMAIL EMAILID,TPC_AUTOMAIL EMAILREQ,TPA_ADD1||','||TPA_ADD2 ADD1,TPA_ADD3 ADD2,TPA_PHNO PHNO "
                sSQL += "FROM TPAmaster "
                sSQL += "WHERE  "
                sSQL += "TPA_STATUS='Y'" & " AND Upper(TPA_NAME)  LIKE '%' || ? || '%' "
                objDB.Parameters.AddWithValue("?", sFilterConditions.Trim().ToUpper)
                sSQL += "UNION ALL "
                sSQL += "SELECT IN_CODE CODE,INC_DESC NAME,"
                sSQL += " 'I' TYPE ,INC_EMAIL EMAILID,INC_AUTOMAIL EMAILREQ,INC_ADD1 ADD1,INC_ADD2 ADD2,INC_CONTACTNO PHNO "
                sSQL += "FROM insurancemaster "
                sSQL += "WHERE  "
                sSQL += "INC_STATUS='Y'" & " AND Upper(INC_DESC)  LIKE '%' || ? || '%') "
                objDB.Parameters.AddWithValue("?", sFilterConditions.Trim().ToUpper)
                sSQL += "ORDER BY NAME "

            End If
            ' Replaces the scalar query text. The parameters collected in either branch are sent
            ' with this text.
            objDB.CommandText = sSQL
            Using objDR As OleDbDataReader = objDB.ExecuteReader
                ' DataTable.Load takes its column names from the aliases in the SELECT, so callers
                ' can rely on CODE, NAME, TYPE and the other aliases as well as the 'T' or 'I'
                ' values.
                objDT.Load(objDR)
            End Using
            objDC.Close()
            Return objDT
        Catch ex As Exception
            ' Logs the declaring type, method name, exception message and request URL. This call
            ' itself reads HttpContext.Current.Request, so it also needs a live web request.
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            ' Callers must check for Nothing, because an empty match returns an empty table while
            ' any error returns Nothing.
            Return Nothing
        Finally
            ' Runs on both paths. Disposing the connection also closes it when the Catch path
            ' skipped the Close call.
            objDB.Dispose()
            objDC.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Does an exact, case-insensitive match on the whole name against both sources. Unlike
    ''' GetInsurance, the argument is not trimmed, so "ABC " does not match "ABC". A Nothing
    ''' argument throws inside the Try and returns Nothing.
    ''' </summary>
    Public Function GetInsurancebyname(ByVal name As String) As DataTable
        Dim objAppSetting As New AppSettings
        Dim objDT As DataTable
        Dim objDB As OleDbCommand
        Dim objDC As OleDbConnection
        objDC = New OleDbConnection
        objDB = New OleDbCommand
        objDT = New DataTable
        Dim sSQL As String = ""


        Try
            objDC.ConnectionString = objAppSetting.GetConnectionString()
            objDC.Open()
            objDB.Connection = objDC


            Dim sSql1 As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            objDB.CommandText = sSql1

            Dim isHo As Object
            isHo = Convert.ToString(objDB.ExecuteScalar())
            ' Uses the same central-hospital switch and the same positional parameter order as
            ' GetInsurance (HoCode, name, HoCode, name), with equality in place of LIKE.
            If isHo = "Y" Then
                sSQL += "SELECT * "
                sSQL += "FROM "
                sSQL += "  (SELECT tpa.TP_CODE CODE, "
                sSQL += "    tpa.TPA_NAME NAME, "
                sSQL += "    'T' TYPE, "
                sSQL += "    tpa.TPC_EMAIL EMAILID, "
                sSQL += "    tpa.TPC_AUTOMAIL EMAILREQ, "
                sSQL += "    tpa.TPA_ADD1 "
                sSQL += "    ||',' "
                sSQL += "    ||tpa.TPA_ADD2 ADD1, "
                sSQL += "    tpa.TPA_ADD3 ADD2, "
                sSQL += "    tpa.TPA_PHNO PHNO "
                sSQL += "  FROM TPAmaster tpa, "
                sSQL += "    CUSTOMER_MULTI cusm "
                sSQL += "  WHERE tpa.TPA_STATUS='Y' AND tpa.CU_CODE  =cusm.CU_CODE"
                sSQL += "  AND cusm.MH_CODE    =? "
                objDB.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
                sSQL += "  AND cusm.CUC_STATUS ='Y'" & " AND Upper(TPA_NAME)  =  ?"
                ' Only the parameter is upper-cased here. The column side is upper-cased in SQL,
                ' so "abc assurance" matches a stored "ABC Assurance".
                objDB.Parameters.AddWithValue("?", name.ToUpper())
                sSQL += "  UNION ALL "
                sSQL += "  SELECT ins.IN_CODE CODE, "
                sSQL += "    ins.INC_DESC NAME, "
                sSQL += "    'I' TYPE , "
                sSQL += "    ins.INC_EMAIL EMAILID, "
                sSQL += "    ins.INC_AUTOMAIL EMAILREQ, "
                sSQL += "    ins.INC_ADD1 ADD1, "
                sSQL += "    ins.INC_ADD2 ADD2, "
                sSQL += "    ins.INC_CONTACTNO PHNO "
                sSQL += "  FROM insurancemaster ins , "
                sSQL += "    CUSTOMER_MULTI cusm "
                sSQL += "  WHERE ins.CU_CODE  =cusm.CU_CODE "
                sSQL += "  AND cusm.MH_CODE   =? "
                objDB.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
                sSQL += "  AND cusm.CUC_STATUS='Y' "
                ' The insurer half applies the same CUSTOMER_MULTI status and HoCode filter as the
                ' TPA half, so both halves are limited to the same head-office customers.
                sSQL += "  AND ins.INC_STATUS ='Y'" & " AND upper(INC_DESC)  = ? ) "
                objDB.Parameters.AddWithValue("?", name.ToUpper())
                sSQL += "  ORDER BY NAME"

            Else
                sSQL = "SELECT * FROM  (SELECT TP_CODE CODE,TPA_NAME NAME, "
                sSQL += " 'T' TYPE,TPC_EMAIL EMAILID,TPC_AUTOMAIL EMAILREQ,TPA_ADD1||','||TPA_ADD2 ADD1,TPA_ADD3 ADD2,TPA_PHNO PHNO "
                sSQL += "FROM TPAmaster "
                sSQL += "WHERE  "
                ' The non-central branch binds two markers, TPA name then insurer name, in the
                ' order they appear in the text.
                sSQL += "TPA_STATUS='Y'" & " AND Upper(TPA_NAME)  = ? "
                objDB.Parameters.AddWithValue("?", name.ToUpper().ToUpper())
                sSQL += "UNION ALL "
                sSQL += "SELECT IN_CODE CODE,INC_DESC NAME,"
                sSQL += " 'I' TYPE ,INC_EMAIL EMAILID,INC_AUTOMAIL EMAILREQ,INC_ADD1 ADD1,INC_ADD2 ADD2,INC_CONTACTNO PHNO "
                sSQL += "FROM insurancemaster "
                sSQL += "WHERE  "
                sSQL += "INC_STATUS='Y'" & " AND Upper(INC_DESC)  = ?) "
                objDB.Parameters.AddWithValue("?", name.ToUpper().ToUpper())
                sSQL += "ORDER BY NAME "

            End If
            objDB.CommandText = sSQL
            Using objDR As OleDbDataReader = objDB.ExecuteReader
                objDT.Load(objDR)
            End Using
            objDC.Close()
            Return objDT
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            ' Returns Nothing on any failure, the same contract as GetInsurance. The error has
            ' already been written through SaveTextToFile.
            Return Nothing
        Finally
            objDB.Dispose()
            objDC.Dispose()
        End Try
    End Function

End Class

#End Region
