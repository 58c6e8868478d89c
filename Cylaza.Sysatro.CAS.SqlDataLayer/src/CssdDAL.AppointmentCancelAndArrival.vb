' Data access for radiology appointments on an Oracle database reached through OleDb. It lists
' active remark texts, loads one booking into a RadiologyDTO, cancels a booking, finds uncancelled
' bills whose procedures map to a machine, and marks a patient as arrived. Each method opens its
' own connection from AppSettings.GetConnectionString, disposes the command and connection in
' Finally, and on failure logs the method, class and current request URL through SaveTextToFile.
' Readers return Nothing on error; the two writers run their statements in one transaction.
' Placeholders are positional "?" markers, so parameters must be added in the order the markers
' appear.
Imports System
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Web
Imports System.IO
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class CssdDAL

    ''' <summary>
    ''' Returns every remark whose REMARK_STATUS is 'Y', as key and text, sorted alphabetically by
    ''' text. The sWord argument plays no part in the query. On any exception the error is logged
    ''' and Nothing is returned, so callers must check for Nothing before binding the table.
    ''' </summary>
    Public Function GetRemarks(ByVal sWord As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim SqlStr As String
        Dim DT As New DataTable
        Dim cmd As New OleDbCommand
        Dim result As DataTable
        Dim c0 As New OleDbConnection
        Dim listUser As New List(Of UserGroupDto)
        SqlStr = ""
        Try
            c0.ConnectionString = oAppSettings.GetConnectionString
            c0.Open()
            cmd.Connection = c0

            SqlStr = " SELECT REMARKS_KEY,REMARKS "
            SqlStr = SqlStr & "  FROM DAILYREMARKS "
            SqlStr = SqlStr & "  WHERE  REMARK_STATUS='Y' "
            SqlStr = SqlStr & "  ORDER BY  REMARKS "
            cmd.CommandText = SqlStr
            ' DataTable.Load consumes the whole reader, so the reader can be closed by Using
            ' before the connection is closed.
            Using dr As OleDbDataReader = cmd.ExecuteReader
                DT.Load(dr)
            End Using
            c0.Close()

            result = DT
            Return result
        Catch ex As Exception
            ' The log text uses HttpContext.Current.Request, so this path needs a live web
            ' request.
            oAppSettings.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            c0.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds one RadiologyDTO from a booking joined to its equipment, equipment type and procedure
    ''' description. The joins are Oracle outer joins (+), so a booking with no matching lookup row
    ''' still comes back, with null names. If nothing matches, a new empty DTO is returned rather
    ''' than Nothing; Nothing comes back only after an exception.
    ''' </summary>
    Public Function GetAppoinmentDTO(ByVal AppSlNo As String) As RadiologyDTO
        Dim oAppSettings As New AppSettings
        Dim SqlStr As String
        Dim cmd As New OleDbCommand
        Dim c0 As New OleDbConnection
        Dim RadDTO As New RadiologyDTO
        Dim DT As New DataTable
        Dim DaStr As String
        DaStr = ""
        SqlStr = ""
        Dim [Decimal] As Integer = 0
        Try
            c0.ConnectionString = oAppSettings.GetConnectionString
            c0.Open()
            cmd.Connection = c0
            SqlStr = " SELECT BK_SLNO, "
            SqlStr = SqlStr & "    radiologybooking.EQ_CODE, "
            SqlStr = SqlStr & "      radiologybooking.EQ_TYPE_CODE, "
            SqlStr = SqlStr & "       REF_DOCODE, "
            SqlStr = SqlStr & "       PTC_NAME, "
            SqlStr = SqlStr & "       PT_NO, "
            SqlStr = SqlStr & "       PTC_MOBILE, "
            SqlStr = SqlStr & "       REMARKS, "
            SqlStr = SqlStr & "       BOOK_DATE, "
            SqlStr = SqlStr & "       BOOK_FRMTIME, "
            SqlStr = SqlStr & "       BOOK_TOTIME, "
            SqlStr = SqlStr & "       INITCAP (EQUIPMENTS.EQ_NAME) EQ_NAME, "
            SqlStr = SqlStr & "       INITCAP (EQUIPMENT_TYPES.EQ_TYPE) EQ_TYPE, "
            SqlStr = SqlStr & "       INITCAP (PRODESCRIPTION.PDC_DESC) PDC_DESC ,"
            SqlStr = SqlStr & "              INITCAP ( "
            ' In Oracle an empty string is NULL, so DECODE maps a missing address line to '' and
            ' otherwise appends a space. For example, add1 'main st' and a null add2 give 'Main St
            ' ' after INITCAP.
            SqlStr = SqlStr & "          DECODE (NVL (PTC_add1, ''), '', '', PTC_add1 || ' ') "
            SqlStr = SqlStr & "          || DECODE (NVL (PTC_Add2, ''), '', '', PTC_add2 || ' ')) "
            SqlStr = SqlStr & "          Address , "
            SqlStr = SqlStr & "   PTC_EMAIL,PTC_CONFIRM,"
            SqlStr = SqlStr & "   REF_DOCODE,PTC_SEX,RH_CODE,"
            SqlStr = SqlStr & "   RADIOLOGYBOOKING.PD_CODE,DO_CODE,"
            ' Charges are wrapped in NVL(...,'0'), so ordinals 33 and 34 hold at least '0' even
            ' when the booking has no charge.
            SqlStr = SqlStr & "   REF_APPMT,CONFIRMREMARKS,SA_CODE,PTC_MARK,radiologybooking.ENT_DATE,radiologybooking.EDIT_DATE,RADIOLOGYBOOKING.US_CODE,RADIOLOGYBOOKING.PTC_DOB,RADIOLOGYBOOKING.PTN_DAYAGE,RADIOLOGYBOOKING.PTN_MONTHAGE,RADIOLOGYBOOKING.PTN_YEARAGE,NVL(RADIOLOGYBOOKING.RBN_ORALCHARGE,'0') RBN_ORALCHARGE,NVL(RADIOLOGYBOOKING.RBN_IVCHARGE,'0') RBN_IVCHARGE "
            SqlStr = SqlStr & "  FROM radiologybooking, equipments, equipment_types,prodescription "
            SqlStr = SqlStr & " WHERE RADIOLOGYBOOKING.EQ_CODE = EQUIPMENTS.EQ_CODE(+) "
            SqlStr = SqlStr & "       AND RADIOLOGYBOOKING.EQ_TYPE_CODE = EQUIPMENT_TYPES.EQ_TYPE_CODE(+) "
            SqlStr = SqlStr & "       and RADIOLOGYBOOKING.PD_CODE= PRODESCRIPTION.PD_CODE(+) "
            ' With an empty serial no filter is added, and the loop below overwrites the same DTO
            ' for each row. The result then holds the last booking by BOOK_DATE and BOOK_FRMTIME.
            If (AppSlNo.Length > 0) Then
                SqlStr = SqlStr & " and BK_SLNO=?"
                cmd.Parameters.AddWithValue("?", AppSlNo.Trim)
            End If
            SqlStr = SqlStr & " order by BOOK_DATE ,BOOK_FRMTIME "
            cmd.CommandText = SqlStr
            Using dr As OleDbDataReader = cmd.ExecuteReader
                ' Fields are read by position in the select list, so adding or moving a column
                ' shifts every later ordinal. For example, REMARKS is ordinal 7 because seven
                ' columns come before it. RefDoctorCode reads the second REF_DOCODE at 17, and
                ' ordinal 3 is never read.
                Do While dr.Read
                    ' BK_SLNO and BOOK_DATE are assigned without a DBNull check, unlike the other
                    ' fields.
                    RadDTO.BK_SlNo = dr.GetValue(0)
                    RadDTO.BookDate = dr.GetValue(8)
                    RadDTO.EquipmentCode = IIf(dr.IsDBNull(1), "", dr.GetValue(1))
                    RadDTO.EquipmentTypeCode = IIf(dr.IsDBNull(2), "", dr.GetValue(2))
                    RadDTO.Remarks = IIf(dr.IsDBNull(7), "", dr.GetValue(7))
                    RadDTO.PatientName = IIf(dr.IsDBNull(4), "", dr.GetValue(4))
                    RadDTO.PatientNo = IIf(dr.IsDBNull(5), "", dr.GetValue(5))
                    RadDTO.FromTime = IIf(dr.IsDBNull(9), "", dr.GetValue(9))
                    RadDTO.ToTime = IIf(dr.IsDBNull(10), "", dr.GetValue(10))
                    RadDTO.EquipmentName = IIf(dr.IsDBNull(11), "", dr.GetValue(11))
                    RadDTO.EquipmentTypeName = IIf(dr.IsDBNull(12), "", dr.GetValue(12))
                    RadDTO.ProName = IIf(dr.IsDBNull(13), "", dr.GetValue(13))
                    RadDTO.Mobile = IIf(dr.IsDBNull(6), "", dr.GetValue(6))
                    RadDTO.Address1 = IIf(dr.IsDBNull(14), "", dr.GetValue(14))
                    RadDTO.Email = IIf(dr.IsDBNull(15), "", dr.GetValue(15))
                    RadDTO.PTC_CONFIRM = CStr(IIf(dr.IsDBNull(16), "", dr.GetValue(16)))
                    RadDTO.RefDoctorCode = IIf(dr.IsDBNull(17), "", dr.GetValue(17))
                    RadDTO.Gender = CStr(IIf(dr.IsDBNull(18), "", dr.GetValue(18)))
                    RadDTO.RefHospCode = IIf(dr.IsDBNull(19), "", dr.GetValue(19))
                    RadDTO.ProcCode = IIf(dr.IsDBNull(20), "", dr.GetValue(20))
                    RadDTO.DoCode = IIf(dr.IsDBNull(21), "", dr.GetValue(21))
                    RadDTO.Reference = IIf(dr.IsDBNull(22), "", dr.GetValue(22))
                    RadDTO.ConfirmationRemarks = IIf(dr.IsDBNull(23), "", dr.GetValue(23))
                    RadDTO.SalutationCode = IIf(dr.IsDBNull(24), "", dr.GetValue(24))
                    RadDTO.PTC_MARK = IIf(dr.IsDBNull(25), "", dr.GetValue(25))
                    RadDTO.EntryDate = IIf(dr.IsDBNull(26), "", dr.GetValue(26))
                    ' Dates fall back to Nothing, ages and charges to 0, and text fields to an
                    ' empty string.
                    RadDTO.EditDate = IIf(dr.IsDBNull(27), Nothing, dr.GetValue(27))
                    RadDTO.UserCode = IIf(dr.IsDBNull(28), "", dr.GetValue(28))
                    RadDTO.DOB = IIf(dr.IsDBNull(29), Nothing, dr.GetValue(29))
                    RadDTO.DayAge = IIf(dr.IsDBNull(30), 0, dr.GetValue(30))
                    RadDTO.MonthAge = IIf(dr.IsDBNull(31), 0, dr.GetValue(31))
                    RadDTO.YearAge = IIf(dr.IsDBNull(32), 0, dr.GetValue(32))
                    RadDTO.OralChanrge = IIf(dr.IsDBNull(33), 0, dr.GetValue(33))
                    RadDTO.IVCharge = IIf(dr.IsDBNull(34), 0, dr.GetValue(34))

                Loop
            End Using

            c0.Close()
            Return RadDTO

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            c0.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Cancels a booking and detaches it from request-detail rows, all in one transaction. Work
    ''' happens only when the DTO's Cancelled flag is True. After an exception the transaction is
    ''' rolled back when it exists and False is returned.
    ''' </summary>
    Function CancelAppoinment(ByVal RadioAppDTO As RadiologyDTO) As Boolean
        Dim oAppSettings As New AppSettings
        Dim SqlStr As String
        Dim cmd As New OleDbCommand
        Dim c0 As New OleDbConnection
        Dim ODBFunctions As New ClassDbFunctions
        Dim Tran As OleDb.OleDbTransaction
        SqlStr = ""
        Dim count As Object
        Try
            c0.ConnectionString = oAppSettings.GetConnectionString
            c0.Open()
            cmd.Connection = c0
            Tran = c0.BeginTransaction
            cmd.Transaction = Tran


            ' If Cancelled is not True, the function ends without a Return, so Visual Basic
            ' returns the default False.
            If RadioAppDTO.Cancelled = True Then

                SqlStr = " UPDATE RADIOLOGYBOOKING "
                SqlStr = SqlStr & "SET   "
                SqlStr = SqlStr & "       BOOK_CANCEL    = 'Y', "
                SqlStr = SqlStr & "       REMARKS   = ?, "
                SqlStr = SqlStr & "       US_CODE        =?, "
                SqlStr = SqlStr & "       EDIT_DATE     = SYSDATE "
                SqlStr = SqlStr & " WHERE  BK_SLNO        =? "

                cmd.CommandText = SqlStr
                cmd.Parameters.AddWithValue("?", RadioAppDTO.Remarks.Trim)
                cmd.Parameters.AddWithValue("?", RadioAppDTO.UserCode.Trim)
                cmd.Parameters.AddWithValue("?", RadioAppDTO.BK_SlNo)
                cmd.ExecuteNonQuery()
                ' Clearing here drops the three update parameters so the count query below binds
                ' only the booking serial.
                cmd.Parameters.Clear()

                SqlStr = "select count(*) from INSPROCREQDETL where RAD_BKSLNO=?"
                cmd.CommandText = SqlStr
                cmd.Parameters.AddWithValue("?", CStr(RadioAppDTO.BK_SlNo))
                ' ExecuteScalar returns the count as an Object, and the comparison below relies on
                ' late binding.
                count = cmd.ExecuteScalar

                If count > 0 Then

                    ' The parameter added for the count is still on the command, so the same
                    ' booking serial binds to this "?".
                    SqlStr = "update INSPROCREQDETL set RAD_BKSLNO = null where RAD_BKSLNO=?"
                    cmd.CommandText = SqlStr
                    cmd.ExecuteNonQuery()

                End If

                count = 0
                ' Parameters were not cleared after the previous statement, so this query and the
                ' update below reuse the booking serial bound earlier.
                SqlStr = "select count(*) from PATPROCDREQDET where RAD_BKSLNO=?"
                cmd.CommandText = SqlStr
                count = cmd.ExecuteScalar

                If count > 0 Then

                    SqlStr = "update PATPROCDREQDET set RAD_BKSLNO = null where RAD_BKSLNO=?"
                    cmd.CommandText = SqlStr
                    cmd.ExecuteNonQuery()

                End If

                ' The commit follows both detach steps, so the booking is cancelled and its links
                ' cleared together, or neither change is kept.
                Tran.Commit()
                c0.Close()
                Return True

            End If

        Catch ex As Exception
            ' Tran is Nothing only if the failure happened before BeginTransaction, for example
            ' while opening the connection.
            If Tran IsNot Nothing Then Tran.Rollback()
            oAppSettings.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            c0.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Lists bill lines for uncancelled bills whose procedure is mapped to the given machine, is
    ''' marked on that mapping, and is not yet accepted by radiology. A null acceptance flag counts
    ''' as 'N'. Patient and bill number filters apply only when non-empty.
    ''' </summary>
    Public Function GetBillDetailsForMachineBypatient(ByVal Pt_no As String, ByVal MachineCode As String, Optional ByVal BillNo As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim SqlStr As String
        Dim DT As New DataTable
        Dim cmd As New OleDbCommand
        Dim result As DataTable
        Dim c0 As New OleDbConnection
        Dim listUser As New List(Of UserGroupDto)
        SqlStr = ""
        Try
            c0.ConnectionString = oAppSettings.GetConnectionString
            c0.Open()
            cmd.Connection = c0
            ' SLNO numbers rows from the highest bill serial downward, so the newest bill gets 1.
            ' The query has no outer ORDER BY, so the order of the returned rows is not fixed by
            ' this number.
            SqlStr = " SELECT  ROW_NUMBER () OVER (ORDER BY  BILLMAST.BMC_SLNO DESC) AS SLNO, "
            SqlStr = SqlStr & "        BILLMAST.PT_NO, "
            SqlStr = SqlStr & "       BILLMAST.BMC_SLNO AS BILLNO, "
            SqlStr = SqlStr & "       BILLMAST.BM_NO AS BM_NO, "
            SqlStr = SqlStr & "       TO_CHAR(BILLMAST.BMD_DATE,'dd/MM/yyyy') AS BILLDATE, "
            ' Priority is a scalar subquery. If more than one request row matches a bill line,
            ' Oracle raises an error, and the Catch returns Nothing.
            SqlStr = SqlStr & "  (Select Procedure_Priority From Patprocdreqdet Where Patprocdreqdet.Bmc_Slno = Billdetl.Bmc_Slno "
            SqlStr = SqlStr & "  And Patprocdreqdet.Pd_Code = Billdetl.Pd_Code And Patprocdreqdet.Pr_Slno = Billdetl.Pr_Slno) Priority,"
            SqlStr = SqlStr & "       (SELECT PDC_DESC "
            SqlStr = SqlStr & "       FROM PRODESCRIPTION "
            SqlStr = SqlStr & "        WHERE BILLDETL.PD_CODE = PRODESCRIPTION.PD_CODE) "
            SqlStr = SqlStr & "       AS PROCNAME, "
            SqlStr = SqlStr & "        BILLDETL.PD_CODE AS PROCCODE,BILLDETL.BMC_CNT "
            SqlStr = SqlStr & "       FROM BILLMAST, BILLDETL "
            SqlStr = SqlStr & "  WHERE     BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
            If Pt_no <> "" Then
                SqlStr = SqlStr & "  AND BILLMAST.PT_NO = ? "
                cmd.Parameters.AddWithValue("?", Pt_no)

            End If
            If BillNo <> "" Then
                SqlStr = SqlStr & "  AND BILLMAST.BM_NO LIKE ?"
                ' Bill numbers match as substrings, so "123" finds "BL-01234".
                cmd.Parameters.AddWithValue("?", "%" & BillNo & "%")
            End If
            SqlStr = SqlStr & "  AND BILLMAST.BMC_CANCEL IS NULL "
            SqlStr = SqlStr & "  AND NVL(BILLDETL.BDC_RADACCEPTED,'N')='N' "

            SqlStr = SqlStr & "  AND BILLDETL.PD_CODE IN "
            SqlStr = SqlStr & "   (SELECT PRODESCRIPTION.PD_CODE "
            SqlStr = SqlStr & "  FROM PRODESCRIPTION, EQUIPMENT_PROCEDUREMAPPING "
            SqlStr = SqlStr & "  WHERE PRODESCRIPTION.PD_CODE = "
            SqlStr = SqlStr & "  EQUIPMENT_PROCEDUREMAPPING.PD_CODE "
            SqlStr = SqlStr & "  AND EQUIPMENT_PROCEDUREMAPPING.EQ_CODE = ? "
            ' This machine parameter is added last because its "?" comes after the optional
            ' patient and bill markers. A Nothing machine code binds as an empty string.
            cmd.Parameters.AddWithValue("?", If(MachineCode, ""))
            SqlStr = SqlStr & "  AND EQUIPMENT_PROCEDUREMAPPING.PROCMARKED = 'Y') "


            cmd.CommandText = SqlStr
            Using dr As OleDbDataReader = cmd.ExecuteReader
                DT.Load(dr)
            End Using
            c0.Close()

            result = DT
            Return result
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            c0.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks a booking as arrived and ties it to a bill and doctor. For an emergency it also flags
    ''' the bill and writes an audit row. All statements share one transaction: True after commit,
    ''' False after rollback and logging.
    ''' </summary>
    Public Function MarkAsArrived(ByVal RadDto As RadiologyDTO) As Boolean
        Dim objSettings As New AppSettings
        Dim C As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim Tran As OleDb.OleDbTransaction
        Dim SqlStr As String = ""
        Dim Docno As String = ""
        ' Opening the connection and beginning the transaction happen before the Try, so a failure
        ' there reaches the caller instead of being logged.
        C.ConnectionString = objSettings.GetConnectionString

        C.Open()
        Cmd.Connection = C
        Tran = C.BeginTransaction
        Cmd.Transaction = Tran
        Try
            With RadDto
                SqlStr = "UPDATE RADIOLOGYBOOKING SET "
                SqlStr = SqlStr & " PTC_MARK='Y', "
                SqlStr = SqlStr & "Rbc_Priority = ?, "
                ' An empty priority is stored as NULL. BMC_SLNO, DO_CODE and BMC_CNT fall back to
                ' an empty string only when they are Nothing.
                Cmd.Parameters.AddWithValue("?", IIf(.Priority <> "", .Priority, DBNull.Value))
                SqlStr = SqlStr & " BOOK_STATUS='A', "
                SqlStr = SqlStr & " BMC_SLNO=?, "
                Cmd.Parameters.AddWithValue("?", If(.BMCSlNo, ""))
                SqlStr = SqlStr & " ARRIVED_TIME=SYSDATE, "
                SqlStr = SqlStr & " DO_CODE=?, "
                Cmd.Parameters.AddWithValue("?", If(.DoCode, ""))
                SqlStr = SqlStr & " BMC_CNT=?, "
                Cmd.Parameters.AddWithValue("?", If(.BMC_CNT, ""))
                SqlStr = SqlStr & " EMERGENCY_MARK=? "
                Cmd.Parameters.AddWithValue("?", CStr(.Emergecy))
                SqlStr = SqlStr & " WHERE BK_SLNO=?"
                ' The six parameters follow the order of the six "?" markers: priority, bill
                ' serial, doctor, count, emergency flag, then booking serial.
                Cmd.Parameters.AddWithValue("?", .BK_SlNo)
                Cmd.CommandText = SqlStr
                Cmd.ExecuteNonQuery()
                Cmd.Parameters.Clear()
                ' Only the exact value "Y" triggers the bill flag and the log row. Any other
                ' value, such as "N", leaves just the booking update.
                If .Emergecy = "Y" Then
                    SqlStr = "Update Billmast Set Bmc_Er = 'Y' Where Bmc_Slno = ?"
                    Cmd.CommandText = SqlStr
                    Cmd.Parameters.AddWithValue("?", If(.BMCSlNo, ""))
                    Cmd.ExecuteNonQuery()
                    Cmd.Parameters.Clear()
                    ' The bill number and patient number are pulled by subqueries spliced into the
                    ' INSERT text. Each subquery carries its own "?", so the bill serial is bound
                    ' twice, once for each.
                    Dim Newvalue = "(Select Bm_No From Billmast Where Bmc_Slno = ?)"
                    Dim PtNo = ("(Select Pt_No From Billmast Where Bmc_Slno = ?)").Trim
                    SqlStr = " INSERT INTO APPLOG ( "
                    SqlStr = SqlStr & "   APC_MODULE,APD_DATE,"
                    SqlStr = SqlStr & "   APC_DOCNO,APD_DOCDATE,APC_TYPE,"
                    SqlStr = SqlStr & "   APC_BEFORE,APC_ACTION,APC_AFTER,"
                    SqlStr = SqlStr & "   PT_NO,US_CODE,APC_REASON,"
                    SqlStr = SqlStr & "   DA_CODE) " & " "
                    SqlStr = SqlStr & "VALUES ("
                    SqlStr = SqlStr & " 'BL', "
                    SqlStr = SqlStr & " SYSDATE , "
                    SqlStr = SqlStr & " " & Newvalue & ", "
                    Cmd.Parameters.AddWithValue("?", If(.BMCSlNo, ""))
                    SqlStr = SqlStr & " SYSDATE , "
                    SqlStr = SqlStr & " 'LAB BILLING', "
                    SqlStr = SqlStr & " '', "
                    SqlStr = SqlStr & " 'M', "
                    SqlStr = SqlStr & " 'EMERGENCY MARKED', "
                    SqlStr = SqlStr & " " & PtNo & ", "
                    Cmd.Parameters.AddWithValue("?", If(.BMCSlNo, ""))
                    SqlStr = SqlStr & " ? , "
                    ' The third marker takes the user code from session state. Concatenating with
                    ' "" turns a missing session value into an empty string.
                    Cmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("Usercode"))
                    SqlStr = SqlStr & " 'FROM RADIOLOGY APPOINTMENT MARK ARRIVAL', "
                    SqlStr = SqlStr & " ' ') "
                    Cmd.CommandText = SqlStr
                    Cmd.ExecuteNonQuery()
                End If

            End With
            ' Committing after both branches keeps the booking update and any emergency changes
            ' atomic.
            Tran.Commit()
            C.Close()
            Return True
        Catch ex As Exception
            Tran.Rollback()
            objSettings.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Cmd.Dispose()
            C.Dispose()
        End Try
    End Function

End Class
