' Makes sure the TRANSACTIONTYPE table holds a fixed set of posting-type and module-code pairs for
' the head-office code in the current web session, then adds one row per active bank payment code
' for three modules. Each pair is counted first and inserted only when the count is zero, so
' running it again adds nothing already there. All reads and inserts share one connection, one
' command object and one transaction, which is committed only after the last pair is handled. The
' function returns True after the commit, or logs the error message and returns False.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.DomainHelper
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class FAInterfaceDAL

#Region " Methods "
    ''' <summary>
    ''' To Insert Postingtype
    ''' </summary>
    Public Function GetPostingType()

        ' objApp supplies both the connection string and the text-file logger used in the Catch
        ' block.
        Dim objApp As New AppSettings
        ' A single transaction covers every count and insert, so the work becomes visible only at
        ' the Commit near the end.
        Dim oTran As OleDbTransaction
        Dim OleDbCon As New OleDbConnection
        Dim OleDbCmd As New OleDbCommand
        Dim sSql As String = ""
        ' Holds the active bank payment types so the reader can be closed before the same command
        ' runs the per-row queries.
        Dim dt As New DataTable
        Dim iCnt As Integer = 0


        Try


            OleDbCon.ConnectionString = objApp.GetConnectionString
            OleDbCon.Open()
            OleDbCmd.Connection = OleDbCon
            ' OleDb rejects a command whose Transaction is unset while the connection has a
            ' pending transaction, so the command is tied to it before any statement runs.
            oTran = OleDbCon.BeginTransaction
            OleDbCmd.Transaction = oTran
            ' This one positional parameter serves every count and insert in the fixed section,
            ' because each of those statements has exactly one "?", which binds to mh_code. If
            ' HttpContext.Current is Nothing, this line throws and the method returns False
            ' through the Catch.
            OleDbCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))

            ' Each block below repeats a check-then-insert pattern: count rows for one
            ' POSTINGTYPE, MODULES_CODE and mh_code, then insert that triple only when none exist.
            ' The OPP module gets C, R, M and O.
            sSql = " Select Count(*) Ll_Cnt From Transactiontype where POSTINGTYPE='C' and MODULES_CODE='OPP'" _
                  & " and mh_code= ? "
            OleDbCmd.CommandText = sSql
            ' ExecuteScalar returns an Object, and the count is converted implicitly into the
            ' Integer.
            iCnt = OleDbCmd.ExecuteScalar

            ' Example: if the session code is H1 and a ('C','OPP','H1') row already exists, the
            ' count is 1 and no insert runs. A count of 0 adds exactly one row.
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " Insert Into Transactiontype (Postingtype, Modules_Code,Mh_Code) "
                sSql = sSql & " values('C','OPP',?)"
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If

            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='R' and MODULES_CODE='OPP'" _
                & " and mh_code=? "
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code) "
                sSql = sSql & "values('R','OPP',?)"
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If

            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='M' and MODULES_CODE='OPP'" _
                & " and mh_code=?"
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code)"
                sSql = sSql & " values('M','OPP',?)"
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If

            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='O' and MODULES_CODE='OPP'" _
                  & " and mh_code=? "
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code)"
                sSql = sSql & " values('O','OPP',?)"
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If

            ' The IPP module gets C, R, M and I, using the same single mh_code parameter.
            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='C' and MODULES_CODE='IPP'" _
                  & " and mh_code= ? "
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code)"
                sSql = sSql & " values('C','IPP',?)"
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If


            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='R' and MODULES_CODE='IPP'" _
                  & " and mh_code=? "
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code) "
                sSql = sSql & " values('R','IPP',?) "
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If


            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='M' and MODULES_CODE='IPP'" _
                  & " and mh_code=?"
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code) " _
                          & "values('M','IPP',?)"
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If


            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='I' and MODULES_CODE='IPP'" _
                  & " and mh_code =? "
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code)" _
                          & " values('I','IPP',?) "
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If

            ' The LBP module gets C, R and M.
            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='C' and MODULES_CODE='LBP'" _
                   & " and mh_code=? "
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code) " _
                          & "values('C','LBP',?) "
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If

            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='R' and MODULES_CODE='LBP'" _
                  & " and mh_code=? "
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code) " _
                           & "values('R','LBP',?) "
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If

            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='M' and MODULES_CODE='LBP'" _
                   & " and mh_code=?"
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code) " _
                          & "values('M','LBP',?)"
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If

            ' The PBP module gets C, R and L.
            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='C' and MODULES_CODE='PBP'" _
                & " and mh_code=? "
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code) " _
                           & "values('C','PBP',?)"
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If


            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='R' and MODULES_CODE='PBP'" _
                  & " and mh_code=?"
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code) " _
                            & "values('R','PBP',?)"
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If


            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='L' and MODULES_CODE='PBP'" _
                  & " and mh_code= ?"
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code) " _
                            & "values('L','PBP',?) "
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If


            iCnt = 0
            ' The NSP module gets only I.
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='I' and MODULES_CODE='NSP'" _
                   & " and mh_code=? "
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code)" _
                      & " values('I','NSP',?)"
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If

            iCnt = 0
            ' The PUP module gets C and L.
            sSql = "select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='C' and MODULES_CODE='PUP'" _
                 & " and mh_code=?"
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then

                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code)" _
                            & "values('C','PUP',?) "
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If


            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='L' and MODULES_CODE='PUP'" _
                & " and mh_code=?"
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code)" _
                            & " values ('L','PUP',?)"
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If


            iCnt = 0
            ' The CBP module gets C, R, Q and D. That brings the fixed section to 21 pairs, each
            ' inserted at most once per run.
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='C' and MODULES_CODE='CBP'" _
                & " and mh_code=?"
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then

                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code) " _
                            & "values('C','CBP',?) "
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If



            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='R' and MODULES_CODE='CBP'" _
                                   & " and mh_code=?"
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code) " _
                            & "values('R','CBP',?) "
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If


            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='Q' and MODULES_CODE='CBP'" _
                & " and mh_code=?"
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code) " _
                               & "values('Q','CBP',?) "
                OleDbCmd.CommandText = sSql

                OleDbCmd.ExecuteNonQuery()
            End If


            iCnt = 0
            sSql = " select count(*) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE='D' and MODULES_CODE='CBP'" _
                & " and mh_code=? "
            OleDbCmd.CommandText = sSql
            iCnt = OleDbCmd.ExecuteScalar
            If iCnt <= 0 Or IsDBNull(iCnt) Then
                sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE,MODULES_CODE,mh_code) " _
                               & "values('D','CBP',?) "
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()
            End If

            ' Removes the mh_code parameter, because this select has no placeholders and the loop
            ' binds its own values for each row.
            OleDbCmd.Parameters.Clear()
            sSql = " select Bp_Code,Bpc_Paytypes,Bpc_Transtype from Bankpaymenttypes where Bpc_Status='Y' "
            OleDbCmd.CommandText = sSql
            ' Loading into the DataTable closes the reader when the Using block ends, which frees
            ' the command to run the scalar and insert statements inside the loop.
            Using oDataReader As OleDbDataReader = OleDbCmd.ExecuteReader
                dt.Load(oDataReader)
            End Using
            ' Each active bank payment code becomes a posting type for OPP, LBP and PBP. For
            ' example, two active rows lead to up to six more inserts.
            For i As Integer = 0 To dt.Rows.Count - 1
                ' A DBNull in Bp_Code fails the implicit conversion to String, which jumps to the
                ' Catch and returns False.
                Dim sPayTypeCode As String = dt.Rows(i).Item("Bp_Code")
                ' Parameters are cleared on every pass, so each statement sees exactly two values
                ' and they don't pile up across rows.
                OleDbCmd.Parameters.Clear()
                ' Placeholders bind by position, so the code must come first and mh_code second,
                ' matching the "?" order in both the select and the insert.
                OleDbCmd.Parameters.AddWithValue("?", sPayTypeCode)
                OleDbCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))

                iCnt = 0
                sSql = " select count ( *) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE =? and MODULES_CODE ='OPP'" _
                    & " and mh_code =? "
                OleDbCmd.CommandText = sSql
                iCnt = OleDbCmd.ExecuteScalar
                ' The count runs inside the same transaction, so it sees rows inserted earlier in
                ' this run. A bank code equal to a fixed letter such as C, or a code repeated
                ' across rows, is therefore not inserted twice.
                If iCnt <= 0 Or IsDBNull(iCnt) Then

                    sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE ,MODULES_CODE , mh_code ) values ( ? , 'OPP' ,?) "
                    OleDbCmd.CommandText = sSql

                    OleDbCmd.ExecuteNonQuery()

                End If


                iCnt = 0
                ' The same count-then-insert for the LBP module, reusing the two parameters
                ' already bound for this row.
                sSql = " select count ( *) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE =? and MODULES_CODE ='LBP'" _
                    & " and mh_code =? "
                OleDbCmd.CommandText = sSql
                iCnt = OleDbCmd.ExecuteScalar
                If iCnt <= 0 Or IsDBNull(iCnt) Then
                    sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE ,MODULES_CODE , mh_code ) values ( ? , 'LBP' ,?) "
                    OleDbCmd.CommandText = sSql

                    OleDbCmd.ExecuteNonQuery()
                End If


                iCnt = 0
                ' The same count-then-insert for the PBP module, again reusing the row's two
                ' parameters.
                sSql = " select count ( *) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE =? and MODULES_CODE ='PBP'" _
                    & " and mh_code =? "
                OleDbCmd.CommandText = sSql
                iCnt = OleDbCmd.ExecuteScalar
                If iCnt <= 0 Or IsDBNull(iCnt) Then
                    sSql = " insert into TRANSACTIONTYPE (POSTINGTYPE ,MODULES_CODE , mh_code ) values ( ? , 'PBP' ,?) "
                    OleDbCmd.CommandText = sSql


                    OleDbCmd.ExecuteNonQuery()
                End If
            Next
            ' Commit is reached only if every earlier statement succeeded. Any exception before
            ' this point skips it, so nothing from this run is committed.
            oTran.Commit()
            OleDbCon.Close()
            ' Because the function declares no return type, this Boolean comes back as an Object
            ' to callers.
            Return True
        Catch ex As Exception
            ' Only the exception message is written, prefixed with the class and method name, and
            ' the caller sees False rather than the exception.
            objApp.SaveTextToFile("FAInterfaceDAL GetPostingType:" & ex.Message, Nothing, "", "")
            Return False
        Finally
            ' Runs on both the success and failure paths, so the command and connection are
            ' disposed whether or not the Commit happened.
            OleDbCmd.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function

#End Region
End Class
