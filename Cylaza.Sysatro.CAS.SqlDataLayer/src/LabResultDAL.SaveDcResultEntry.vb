' Saves a differential-count result for one lab bill and marks the matching test row as entered,
' with every statement in one OLE DB transaction. Mode "Save" gets a new serial from a database
' function and inserts a DCRESULT row. "Edit" rewrites the row keyed by the DTO's Slno, and any
' other mode skips the DCRESULT write. The method then reads the test's checked flag: Y rolls
' everything back and returns status C. Otherwise TESTRESULT is updated, the transaction commits
' and the status is T; an exception rolls back, is logged and gives F.
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web



Partial Public Class LabResultDAL



    ''' <summary>
    ''' Returns the same DTO it receives, with Slno filled in on save and ReturnStatus set to T, C
    ''' or F, so callers read the outcome from the DTO rather than from an exception.
    ''' </summary>
    Public Function SaveDcResultEntry(DcresultEntrydto As Core.DCResultEntryDto)


        Dim _AppSettings As New AppSettings
        Dim Sqlstr As String = ""
        Dim Tran As OleDbTransaction
        Dim Con As OleDbConnection
        Dim Scm As OleDbCommand = New OleDbCommand
        Con = New OleDbConnection
        Con.ConnectionString = _AppSettings.GetConnectionString() ' CONNECTION STRING
        ' The connection is opened and the transaction begun outside the Try, so a connection
        ' failure reaches the caller as an exception instead of status F.
        Con.Open()
        Scm.Connection = Con
        Tran = Con.BeginTransaction
        Scm.Transaction = Tran

        Try
            With DcresultEntrydto

                Dim Rowse As Integer
                If .Mode = "Save" Then
                    ' GEN_DCC_SLNO is given the current year and the hospital code with single
                    ' quotes removed; its result is stored in the DTO so the INSERT below and the
                    ' caller both see the new serial.
                    Sqlstr = " SELECT GEN_DCC_SLNO(" & Date.Now.Year & ",'" & Replace(.MultiHospitalCode, "'", "") & "') FROM DUAL"
                    Scm.CommandText = Sqlstr
                    Dim IntSlno As Object = Scm.ExecuteScalar
                    .Slno = IntSlno


                    Sqlstr = " INSERT INTO DCRESULT (DCC_NEUTRO, "
                    Sqlstr += "                      DCC_LYMPH, "
                    Sqlstr += "                      DCC_EOSIN, "
                    Sqlstr += "                      DCC_MONO, "
                    Sqlstr += "                      DCC_BASO, "
                    Sqlstr += "                      DCC_BLAST, "
                    Sqlstr += "                      DCC_PMYELO, "
                    Sqlstr += "                      DCC_MYELO, "
                    Sqlstr += "                      DCC_MMYELO, "
                    Sqlstr += "                      DCC_STAB, "
                    Sqlstr += "                      DCC_OTHERS, "
                    Sqlstr += "                      RPC_DONE, "
                    Sqlstr += "                      DCC_SLNO, "
                    Sqlstr += "                      OU_CODE, "
                    Sqlstr += "                      DCD_DATE, "
                    Sqlstr += "                      BMC_SLNO, "
                    Sqlstr += "                      US_CODE, "
                    Sqlstr += "                      PD_CODE, "
                    Sqlstr += "                      BMC_CNT,DCC_MHCODE) "

                    ' Apart from the others text, every value is spliced in as a quoted literal
                    ' with its single quotes stripped, so a value written O'Neil is stored as
                    ' ONeil.
                    Sqlstr += "     VALUES ('" & .Neutro.Replace("'", "") & "', "
                    Sqlstr += "             '" & .Lymph.Replace("'", "") & "', "
                    Sqlstr += "             '" & .Eosin.Replace("'", "") & "', "
                    Sqlstr += "             '" & .Mono.Replace("'", "") & "', "
                    Sqlstr += "             '" & .Baso.Replace("'", "") & "', "
                    Sqlstr += "             '" & .Blast.Replace("'", "") & "', "
                    Sqlstr += "             '" & .PMeylo.Replace("'", "") & "', "
                    Sqlstr += "             '" & .Meylo.Replace("'", "") & "', "
                    Sqlstr += "             '" & .MMeylo.Replace("'", "") & "', "
                    Sqlstr += "             '" & .Stab.Replace("'", "") & "', "
                    ' This ? is the only marker in the statement, and OLE DB binds by position, so
                    ' the single parameter added below fills DCC_OTHERS.
                    Sqlstr += "             ?, "
                    Sqlstr += "             '" & .EntryDone.Replace("'", "") & "', "
                    Sqlstr += "             '" & .Slno.Replace("'", "") & "', "
                    Sqlstr += "             '" & .OuCode.Replace("'", "") & "', "
                    Sqlstr += "             SYSDATE, "
                    Sqlstr += "             '" & .BillNo.Replace("'", "") & "', "
                    Sqlstr += "             '" & .UserCode.Replace("'", "") & "', "
                    Sqlstr += "             '" & .PdCode.Replace("'", "") & "', "
                    Sqlstr += "             '" & .BmcCnt.Replace("'", "") & "','" & Replace(.MultiHospitalCode, "'", "") & "') "

                    ' The same command object runs every statement in this method, so old
                    ' parameters must be cleared first.
                    Scm.Parameters.Clear()
                    Scm.CommandText = Sqlstr
                    Dim ParamOther As New OleDbParameter("?", OleDbType.VarChar)
                    ParamOther.Value = .Others.Replace("'", "")
                    Scm.Parameters.Add(ParamOther)
                    Rowse = Scm.ExecuteNonQuery()


                ' Edit finds the row by DCC_SLNO, so the DTO must carry a serial from an earlier
                ' save; US_CODE, OU_CODE and the hospital code keep their saved values.
                ElseIf .Mode = "Edit" Then
                    Sqlstr = " UPDATE DCRESULT "
                    Sqlstr += "   SET DCC_NEUTRO = '" & .Neutro.Replace("'", "") & "', "
                    Sqlstr += "       DCC_LYMPH = '" & .Lymph.Replace("'", "") & "', "
                    Sqlstr += "       DCC_EOSIN = '" & .Eosin.Replace("'", "") & "', "
                    Sqlstr += "       DCC_MONO = '" & .Mono.Replace("'", "") & "', "
                    Sqlstr += "       DCC_BASO = '" & .Baso.Replace("'", "") & "', "
                    Sqlstr += "       DCC_BLAST = '" & .Blast.Replace("'", "") & "', "
                    Sqlstr += "       DCC_PMYELO = '" & .PMeylo.Replace("'", "") & "', "
                    Sqlstr += "       DCC_MYELO = '" & .Meylo.Replace("'", "") & "', "
                    Sqlstr += "       DCC_MMYELO = '" & .MMeylo.Replace("'", "") & "', "
                    Sqlstr += "       DCC_STAB = '" & .Stab.Replace("'", "") & "', "
                    Sqlstr += "       DCC_OTHERS = ?, "
                    Sqlstr += "       DCD_DATE = SYSDATE,"
                    Sqlstr += "       BMC_SLNO = '" & .BillNo.Replace("'", "") & "', "
                    Sqlstr += "       PD_CODE = '" & .PdCode.Replace("'", "") & "', "
                    Sqlstr += "       BMC_CNT = '" & .BmcCnt.Replace("'", "") & "',RPC_DONE='" & .EntryDone.Replace("'", "") & "' "
                    Sqlstr += " WHERE DCC_SLNO = '" & Replace(.Slno, "'", "") & "' "


                    Scm.Parameters.Clear()
                    Scm.CommandText = Sqlstr
                    Dim ParamOther As New OleDbParameter("?", OleDbType.VarChar)
                    ParamOther.Value = .Others.Replace("'", "")
                    Scm.Parameters.Add(ParamOther)
                    Rowse = Scm.ExecuteNonQuery()

                End If

                Dim DTcheckTestresult As New DataTable


                ' This check runs after the DCRESULT write but inside the same transaction, so a
                ' rollback below also discards that write. NVL turns a null flag into N, and the
                ' join supplies the test description for the message.
                Sqlstr = "SELECT NVL(testresult.tsc_checked,'N') tsc_checked, "
                Sqlstr += "  initcap(Prodescription.Pdc_Desc) Pdc_Desc"
                Sqlstr += "  FROM testresult, "
                Sqlstr += "    Prodescription "
                Sqlstr += "  WHERE Prodescription.pd_code=Testresult.Tsc_Pdcodesub"
                Sqlstr += "    AND   testresult.bmc_slno = '" & Replace(.BillNo.Trim, "'", "") & "'"
                Sqlstr += "       AND testresult.TSC_PDCODESUB = '" & Replace(.PdSubCode.Trim, "'", "") & "'"
                Sqlstr += "      AND testresult.bmc_cnt = '" & Replace(.BmcCnt.Trim, "'", "") & "'"
                Sqlstr += "     AND testresult.LABOUTLET = '" & Replace(.OuCode.Trim, "'", "") & "'"
                Sqlstr += "     AND testresult.TSC_MHCODE = '" & Replace(.MultiHospitalCode.Trim, "'", "") & "'"


                Scm.Parameters.Clear()
                Scm.CommandText = Sqlstr
                Using dr As OleDbDataReader = Scm.ExecuteReader()
                    DTcheckTestresult.Load(dr)
                End Using

                ' Only the first row is read. If no row matches, Rows(0) throws and the method
                ' ends through the Catch with status F.
                If DTcheckTestresult.Rows(0).Item("tsc_checked") = "Y" Then
                    .ReturnStatus = "C"
                    .ReturnRemark = DTcheckTestresult.Rows(0).Item("Pdc_Desc")
                    ' For status C nothing is saved, and ReturnRemark carries the description of
                    ' the already-checked test.
                    Tran.Rollback()
                    Con.Dispose()
                    Return DcresultEntrydto

                End If

                ' Copies ProvisionalResult into TSC_CHECKED and EntryDone into LT_CODE. This WHERE
                ' matches on bill, count and both product codes, while the check above also
                ' filtered on outlet and hospital code.
                Sqlstr = " UPDATE TESTRESULT "
                Sqlstr += "   SET TSC_PREPUSCODE = '" & Replace(.UserCode, "'", "") & "', "
                Sqlstr += "       TSC_ENTERED = 'Y', "
                Sqlstr += "       TSC_CHECKED = '" & Replace(.ProvisionalResult, "'", "") & "', "
                Sqlstr += "       TSD_ENTDATE = SYSDATE, "
                Sqlstr += "       TSC_PROVRESULT_USCODE = '" & Replace(.UserCode, "'", "") & "', "
                Sqlstr += "       TSD_PROVRESULT_DATE = SYSDATE, "
                Sqlstr += "       TSC_RESULTHIDE = '" & Replace(.HideResult, "'", "") & "',LT_CODE='" & Replace(.EntryDone.Trim, "'", "") & "' "
                Sqlstr += " WHERE     BMC_SLNO = '" & Replace(.BillNo, "'", "") & "' "
                Sqlstr += "       AND BMC_CNT = '" & Replace(.BmcCnt, "'", "") & "' "
                Sqlstr += "       AND PD_CODE = '" & Replace(.PdCode, "'", "") & "' "
                Sqlstr += "       AND TSC_PDCODESUB = '" & Replace(.PdSubCode, "'", "") & "' "


                ' Parameters were cleared before the check query and none are added here, so the
                ' statement runs with no bound values.
                Scm.CommandText = Sqlstr
                Scm.ExecuteNonQuery()

            End With

            ' Commits only after both tables are written; status T is set after the connection
            ' closes, on the DTO that is returned.
            Tran.Commit()
            Con.Close()


            DcresultEntrydto.ReturnStatus = "T"

            Return DcresultEntrydto

        Catch ex As Exception
            Tran.Rollback()

            ' Logs the declaring class, method name, message and request URL through AppSettings
            ' before reporting F.
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            DcresultEntrydto.ReturnStatus = "F"
            Return DcresultEntrydto
        Finally
            ' Runs on every exit, including the early status C return, which has already disposed
            ' the connection once.
            Scm.Dispose()
            Con.Dispose()

        End Try

    End Function

End Class
