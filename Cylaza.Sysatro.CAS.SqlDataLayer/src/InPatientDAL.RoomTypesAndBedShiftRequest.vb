' Data access for in-patient bed shifts: it looks up room types and room categories for one
' hospital, and saves, cancels and approves bed shift requests in an Oracle-style database over
' OleDb. Each method opens its own connection from AppSettings.GetConnectionString and disposes it
' in Finally, so no connection or command is shared between calls. SaveBedShiftRequest and
' MarkBedShift run all their statements in one transaction and either commit everything and return
' True, or roll back, log and return False. The two search methods return a DataTable, or Nothing
' after logging a failure. OleDb binds "?" placeholders by position, so every Parameters.Add must
' follow the order of the placeholders in the SQL text.
Imports System
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class InPatientDAL


#Region "RequestBedShift"

    ''' <summary>
    ''' Returns at most 50 active room types with their active categories for hospital MhCode,
    ''' filtered by Search_Val as a substring of the type code, type name, category code or category
    ''' name. A Nothing argument is sent as an empty string.
    ''' </summary>
    Public Function SearchRoomType(Optional ByVal Search_Val As String = "", Optional ByVal MhCode As String = "") As DataTable
        Dim Result As New DataTable
        Dim Clsset As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings
        Dim pCommand As New Data.OleDb.OleDbCommand
        Dim pConnection As New Data.OleDb.OleDbConnection
        Dim strQry As String = ""
        Try
            pConnection.ConnectionString = Clsset.GetConnectionString()
            pConnection.Open()
            pCommand.Connection = pConnection
            ' ROOMTYPE is joined to ROOMCATEGORY on RC_CODE, and both rows must have status 'Y'. A
            ' type whose category is inactive is therefore left out.
            strQry = "  SELECT ROOMTYPE.RT_CODE AS Room_TypeCode,    "
            strQry &= "          ROOMTYPE.RTC_DESC AS Room_TypeName,    "
            strQry &= "         ROOMCATEGORY.RC_CODE AS Room_CategoryCode,    "
            ' NVL turns a null ICU or common-occupancy flag into 'N', so callers always get 'Y',
            ' 'N' or a stored value and never a null.
            strQry &= "             ROOMCATEGORY.RCC_DESC AS Room_CategoryName, NVL(ROOMTYPE.ICU,'N') as ICU, NVL(RMC_COMMONOCCUPTYPE,'N') as RMC_COMMONOCCUPTYPE  "
            strQry &= "     FROM ROOMTYPE, ROOMCATEGORY "
            strQry &= "     WHERE     ROOMTYPE.RC_CODE = ROOMCATEGORY.RC_CODE AND ROOMTYPE.RTC_STATUS = 'Y' AND ROOMCATEGORY.RCC_STATUS = 'Y'         "
            strQry &= "  AND RTC_MHCODE=? "
            ' This first parameter fills the RTC_MHCODE placeholder. It has to be added before the
            ' four search parameters because the placeholder comes first in the text.
            pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(MhCode, "")
            ' The search value is wrapped in wildcards with ||, so "DEL" matches any of the four
            ' columns that contain "DEL" anywhere. The same value has to be added four times, once
            ' for each placeholder.
            strQry &= "               AND   ((ROOMTYPE.RT_CODE LIKE '%' || ? || '%') OR ( ROOMTYPE.RTC_DESC LIKE '%' || ? || '%') OR( ROOMCATEGORY.RC_CODE LIKE '%' || ? || '%') OR( ROOMCATEGORY.RCC_DESC LIKE '%' || ? || '%'))"
            pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(Search_Val, "")
            pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(Search_Val, "")
            pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(Search_Val, "")
            pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(Search_Val, "")
            strQry &= "               ORDER BY ROOMTYPE.RTC_DESC"
            ' ROWNUM is applied in an outer query around the ordered inner query, so the 50 rows
            ' kept are the first 50 by type name and not 50 arbitrary rows sorted afterwards.
            strQry = "SELECT * FROM (" & strQry & ") WHERE ROWNUM <= 50"
            pCommand.CommandText = strQry
            ' Result.Load copies all rows before the reader is closed, so the table can still be
            ' used after the connection is disposed in Finally.
            Using dr As Data.OleDb.OleDbDataReader = pCommand.ExecuteReader
                Result.Load(dr)
            End Using
            Return Result


        Catch ex As Exception
            ' The failure is logged with the class name, the method name, the message and the raw
            ' URL of the current HTTP request, so this relies on HttpContext.Current being set.
            Clsset.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name() + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name(), ex, "", "")
            ' Callers get Nothing instead of an empty table when the query fails, so they must
            ' check for Nothing before reading rows.
            Return Nothing
        Finally
            ' Finally disposes the command and the connection on success and on failure alike,
            ' including after the early Return.
            pCommand.Dispose()
            pConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves one bed shift request in a single transaction. An empty CancelMode with EditMode other
    ''' than "E" inserts a new request, EditMode "E" updates an existing one, and any other
    ''' CancelMode marks it cancelled. Each path may also write a patient assessment, and after any
    ''' path a linked release document may be updated. Returns True on commit and False after a
    ''' rollback.
    ''' </summary>
    Public Function SaveBedShiftRequest(ByVal BedShiftReqDto As BedShiftRequestDto) As Boolean
        Dim trans As Data.OleDb.OleDbTransaction
        Dim Clsset As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings
        Dim pCommand As New Data.OleDb.OleDbCommand
        Dim pConnection As New Data.OleDb.OleDbConnection
        Dim tmpString As String = ""
        Dim tmpEncrString As String = ""
        Dim tmpCodingValue As String = ""
        Dim tmpIntValfromTable As Integer = 0
        Dim strBedShiftRequestSlNo As String = ""


        Try
            pConnection.ConnectionString = Clsset.GetConnectionString()
            pConnection.Open()
            pCommand.Connection = pConnection
            ' Every statement below uses this transaction, so the request row, the assessment row,
            ' the PAN_CODE link and the release-document update are kept or lost together.
            trans = pConnection.BeginTransaction
            pCommand.Transaction = trans

            With BedShiftReqDto
                ' The year comes from the server clock and is the first argument used to generate
                ' the serial number, for example 2024 as an integer.
                Dim Year As Integer = DateTime.Now.Year
                ' CancelMode decides the path: an empty value means insert or edit, and any other
                ' value means cancel.
                If .CancelMode = "" Then
                    If .EditMode <> "E" Then
                        'Coding Begins
                        tmpString = "SELECT GEN_BESHIFTREQ_SLNO(?,?) FROM DUAL"
                        ' The year and the hospital code are the two positional arguments of
                        ' GEN_BESHIFTREQ_SLNO, in that order.
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.Integer).Value = Year
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.MultiHospitalCode, "")
                        pCommand.CommandText = tmpString
                        ' The generated serial is written back to the DTO's SerialNo. This lets
                        ' the caller read it, and the PAN_CODE link and the release-document
                        ' update below use it too.
                        strBedShiftRequestSlNo = CType(pCommand.ExecuteScalar(), String)
                        'Coding Ends   
                        .SerialNo = strBedShiftRequestSlNo
                        ' The same command is reused for every statement, so its parameters must
                        ' be cleared before each new statement. Otherwise the old values would
                        ' bind to the new placeholders.
                        pCommand.Parameters.Clear()
                        ' The eighteen columns match eighteen placeholders or expressions.
                        ' BSD_DATE takes SYSDATE directly, so seventeen parameters are added in
                        ' column order.
                        tmpString = " INSERT  INTO BEDSHIFTREQUEST( "
                        tmpString &= "   BSC_SLNO, BSD_DATE, PT_NO,  IP_NO, BD_CODE,  "
                        tmpString &= "   RT_CODE, RC_CODE, NS_CODE, BSC_REQRTCODE,BSC_REQRCCODE,BSC_OCCUPTYPE,BSC_CANCEL,BSC_ASSESSTATUS,  "
                        tmpString &= "   BSC_IPAPROVSTATUS, BSC_SHIFTSTATUS, MH_CODE,BSD_REQUSCODE,BSC_REMARKS) VALUES ( "
                        tmpString &= "? ,SYSDATE, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.SerialNo, "")
                        tmpString &= "? ,?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.PatientNo, "")
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.IpNumber, "")
                        tmpString &= "? ,?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.CurrentBDCode, "")
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.CurrentRTypeCode, "")
                        tmpString &= "? ,?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.CurrentRCategoryCode, "")
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.CurrentNSCode, "")
                        tmpString &= "? ,?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.RequiredRTypeCode, "")
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.RequiredRCategoryCode, "")
                        tmpString &= "? ,?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.AllocationType, "")
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.CancelStat, "")
                        tmpString &= "? ,?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.AssestStatus, "")
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.IpAppStatus, "")
                        tmpString &= "? ,?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.ShiftStatus, "")
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.MultiHospitalCode, "")
                        ' The last two placeholders are BSD_REQUSCODE and BSC_REMARKS. UserCode is
                        ' added here and the remarks parameter is added last, after CommandText is
                        ' set, which still matches its position.
                        tmpString &= "?,? )"
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.UserCode, "")

                        pCommand.CommandText = tmpString

                        ' Unlike the other values, Remarks is not replaced with an empty string
                        ' when it is Nothing.
                        Dim remarksParam As New Data.OleDb.OleDbParameter("", Data.OleDb.OleDbType.VarChar)
                        remarksParam.Value = .Remarks
                        pCommand.Parameters.Add(remarksParam)

                        tmpIntValfromTable = pCommand.ExecuteNonQuery
                        pCommand.Parameters.Clear()

                        ' The assessment row is created only when GetAssessmentEnabled returns "Y"
                        ' and the request's AssestStatus is "P". Any other combination saves only
                        ' the request.
                        If GetAssessmentEnabled() = "Y" Then
                            If .AssestStatus = "P" Then
                                tmpString = ""
                                ' The next assessment key is the highest PAN_CODE of all
                                ' hospitals plus one. For example, a maximum of 41 gives 42,
                                ' and an empty table gives 1 because NVL turns the missing
                                ' maximum into 0. This runs inside the save
                                ' transaction, so the key is only kept if the whole save
                                ' commits.
                                tmpString = " LOCK TABLE PATIENTASSESSMENT IN EXCLUSIVE MODE "
                                ' The exclusive table lock lasts until the transaction commits or
                                ' rolls back. Other sessions that try to lock PATIENTASSESSMENT
                                ' the same way have to wait, so their MAX+1 reads come after this
                                ' save finishes.
                                pCommand.CommandText = tmpString
                                pCommand.ExecuteNonQuery()
                                tmpString = " SELECT NVL(MAX(PAN_CODE) ,0)+1 AS LASTID FROM PATIENTASSESSMENT "
                                pCommand.CommandText = tmpString
                                ' The new key is kept as an Object and bound as Decimal both in
                                ' the assessment insert and in the PAN_CODE update below, so both
                                ' use the same number.
                                Dim assLstId As Object = pCommand.ExecuteScalar()

                                pCommand.Parameters.Clear()
                                ' The admission's RS_CODE is read from IPADMISS and stored as the
                                ' admission reason code of the assessment.
                                tmpString = "SELECT RS_CODE FROM IPADMISS WHERE IP_NO=?"
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.IpNumber, "")
                                pCommand.CommandText = tmpString
                                Dim rsCode As Object = pCommand.ExecuteScalar()

                                pCommand.Parameters.Clear()
                                tmpString = ""
                                tmpString = " INSERT INTO PATIENTASSESSMENT ( "
                                tmpString &= "   PAN_CODE,PT_NO,IP_NO,  "
                                tmpString &= "   PAD_ADDDATE,PAC_DOCODE,PAC_ASSREASONCODE,  "
                                tmpString &= "   PAC_ADMREASONCODE,PAC_ROOMCATCODE,MH_CODE,PAD_ASMTDATE,PAC_DOCTORREMARKS)  "
                                tmpString &= "  VALUES( "
                                tmpString &= "?,?,?,SYSDATE, "
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.Decimal).Value = assLstId
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.PatientNo, "")
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.IpNumber, "")
                                ' The assessment reason is the fixed code 'RC'. The assessment
                                ' date is TRUNC(SYSDATE), today with the time removed, while
                                ' PAD_ADDDATE keeps the full SYSDATE.
                                tmpString &= "?,'RC',?,?,?,TRUNC(SYSDATE),? ) "
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.DoCode, "")
                                ' ExecuteScalar returns Nothing when IPADMISS has no row for this
                                ' IP number, and in that case a database null is stored instead of
                                ' an empty string.
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(rsCode, DBNull.Value)
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.RequiredRCategoryCode, "")
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.MultiHospitalCode, "")
                                pCommand.CommandText = tmpString

                                Dim remarksPaParam As New Data.OleDb.OleDbParameter("", Data.OleDb.OleDbType.VarChar)
                                remarksPaParam.Value = .Remarks
                                pCommand.Parameters.Add(remarksPaParam)



                                tmpIntValfromTable = pCommand.ExecuteNonQuery

                                pCommand.Parameters.Clear()
                                ' This stores the new assessment key on the request row, matched
                                ' on serial, patient, IP number and hospital. Later edits and
                                ' cancels pass it back as PACode.
                                tmpString = "UPDATE BEDSHIFTREQUEST  "
                                tmpString &= " SET PAN_CODE=? "
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.Decimal).Value = assLstId
                                tmpString &= " WHERE BSC_SLNO=? AND PT_NO=? "
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.SerialNo, "")
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.PatientNo, "")
                                tmpString &= " AND IP_NO=? AND MH_CODE=?"
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.IpNumber, "")
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.MultiHospitalCode, "")
                                pCommand.CommandText = tmpString
                                tmpIntValfromTable = pCommand.ExecuteNonQuery
                            End If
                        End If

                    Else
                        ' The edit path rewrites every editable column of the existing request and
                        ' resets BSD_DATE to SYSDATE. The row is found by serial, hospital,
                        ' patient and IP number, so SerialNo must already be set.
                        tmpString = ""
                        tmpString = "UPDATE BEDSHIFTREQUEST SET "
                        tmpString &= " BSD_DATE=SYSDATE, "
                        tmpString &= " BD_CODE=?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.CurrentBDCode, "")
                        tmpString &= " RT_CODE=?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.CurrentRTypeCode, "")
                        tmpString &= " RC_CODE=?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.CurrentRCategoryCode, "")
                        tmpString &= " NS_CODE=?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.CurrentNSCode, "")
                        tmpString &= " BSC_REQRTCODE=?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.RequiredRTypeCode, "")
                        tmpString &= " BSC_REQRCCODE=?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.RequiredRCategoryCode, "")
                        tmpString &= " BSC_OCCUPTYPE=?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.AllocationType, "")
                        tmpString &= " BSC_ASSESSTATUS=?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.AssestStatus, "")
                        tmpString &= " BSC_IPAPROVSTATUS=?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.IpAppStatus, "")
                        tmpString &= " BSC_SHIFTSTATUS=?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.ShiftStatus, "")

                        tmpString &= " MH_CODE=?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.MultiHospitalCode, "")
                        tmpString &= " BSD_REQUSCODE=?, "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.UserCode, "")
                        tmpString &= " BSC_REMARKS=? "

                        ' The remarks parameter is added here, between BSD_REQUSCODE and the WHERE
                        ' values, because BSC_REMARKS is the last placeholder in the SET list.
                        Dim remarksParam As New Data.OleDb.OleDbParameter("", Data.OleDb.OleDbType.VarChar)
                        remarksParam.Value = .Remarks
                        pCommand.Parameters.Add(remarksParam)

                        ' The four key parameters follow the SET values in the same order as their
                        ' placeholders: serial, hospital, patient, IP number.
                        tmpString &= " WHERE "
                        tmpString &= " BSC_SLNO=? AND "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.SerialNo, "")
                        tmpString &= " MH_CODE=? AND "
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.MultiHospitalCode, "")
                        tmpString &= " PT_NO=? AND IP_NO=?"
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.PatientNo, "")
                        pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.IpNumber, "")
                        pCommand.CommandText = tmpString

                        tmpIntValfromTable = pCommand.ExecuteNonQuery
                        pCommand.Parameters.Clear()

                        ' When editing, the existing assessment is updated instead of a new one
                        ' being inserted. Only the room category, the assessment date and the
                        ' remarks change.
                        If GetAssessmentEnabled() = "Y" Then
                            If .AssestStatus = "P" Then
                                pCommand.Parameters.Clear()
                                tmpString = ""
                                tmpString = "UPDATE PATIENTASSESSMENT SET "
                                tmpString &= " PAC_ROOMCATCODE=?, "
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.RequiredRCategoryCode, "")
                                tmpString &= " PAD_ASMTDATE=TRUNC(SYSDATE), "
                                tmpString &= " PAC_DOCTORREMARKS=? "

                                Dim remarksPaParam As New Data.OleDb.OleDbParameter("", Data.OleDb.OleDbType.VarChar)
                                remarksPaParam.Value = .Remarks
                                pCommand.Parameters.Add(remarksPaParam)

                                tmpString &= " WHERE "
                                tmpString &= " PAN_CODE=? AND "
                                ' PACode comes from the caller and is bound as VarChar, while the
                                ' insert path binds PAN_CODE as Decimal.
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.PACode, "")
                                tmpString &= " MH_CODE=? AND "
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.MultiHospitalCode, "")
                                tmpString &= " PT_NO=? AND IP_NO=?"
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.PatientNo, "")
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.IpNumber, "")
                                pCommand.CommandText = tmpString

                                tmpIntValfromTable = pCommand.ExecuteNonQuery
                            End If
                        End If


                    End If
                Else
                    ' Cancelling only sets BSC_CANCEL to the caller's CancelStat. No other column
                    ' of the request changes.
                    tmpString = "UPDATE BEDSHIFTREQUEST SET "
                    tmpString &= " BSC_CANCEL=? "
                    pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.CancelStat, "")
                    tmpString &= " WHERE "
                    tmpString &= " BSC_SLNO=? AND "
                    pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.SerialNo, "")
                    tmpString &= " MH_CODE=? AND "
                    pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.MultiHospitalCode, "")
                    tmpString &= " PT_NO=? AND IP_NO=?"
                    pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.PatientNo, "")
                    pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.IpNumber, "")
                    pCommand.CommandText = tmpString

                    tmpIntValfromTable = pCommand.ExecuteNonQuery


                    If GetAssessmentEnabled() = "Y" Then
                        If .AssestStatus = "P" Then

                            pCommand.Parameters.Clear()
                            ' The count checks whether an assessment with the caller's PACode
                            ' exists before it is marked cancelled.
                            tmpString = "SELECT COUNT(*) FROM PATIENTASSESSMENT WHERE PAN_CODE=?"
                            pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.PACode, "")
                            pCommand.CommandText = tmpString
                            Dim chkCount As Integer = CType(pCommand.ExecuteScalar(), Integer)
                            ' When the assessment exists, its PAC_CANCEL is set to 'Y', matched on
                            ' key, patient, IP number and hospital.
                            If chkCount > 0 Then

                                pCommand.Parameters.Clear()
                                tmpString = ""
                                tmpString = "UPDATE PATIENTASSESSMENT "
                                tmpString &= " SET PAC_CANCEL='Y' "
                                tmpString &= " WHERE PAN_CODE=? AND PT_NO=? "
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.PACode, "")
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.PatientNo, "")
                                tmpString &= " AND IP_NO=? AND MH_CODE=?"
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.IpNumber, "")
                                pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.MultiHospitalCode, "")

                            End If
                            pCommand.CommandText = tmpString
                            tmpIntValfromTable = pCommand.ExecuteNonQuery
                        End If
                    End If
                End If


                ' After any of the three paths, when a release-document serial is given and the
                ' page code is "TH", that document is linked to this request's serial and its
                ' status is set to 'BSR'.
                If .Pdc_slno <> "" And .pagefrom = "TH" Then
                    pCommand.Parameters.Clear()
                    tmpString = "UPDATE PatReleaseDocReq   "
                    tmpString &= " SET BSC_SLNO=?, PDC_STATUS='BSR'"
                    pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.SerialNo, "")
                    tmpString &= " WHERE PDC_SLNO=? AND PT_NO=? AND MH_CODE=?"
                    pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.Pdc_slno, "")
                    pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.PatientNo, "")
                    pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.MultiHospitalCode, "")
                    pCommand.CommandText = tmpString
                    tmpIntValfromTable = pCommand.ExecuteNonQuery
                End If


            End With
            ' The commit happens only after every statement has succeeded. The connection is then
            ' closed and disposed again in Finally.
            trans.Commit()
            pConnection.Close()
            Return True
        Catch ex As Exception
            ' Any exception rolls back every statement run so far in this call, so no part of the
            ' save is left behind.
            If trans IsNot Nothing Then trans.Rollback()
            Clsset.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name() + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name(), ex, "", "")
            ' Callers see only False. The details of the failure are kept only in the log written
            ' by SaveTextToFile.
            Return False
        Finally
            pCommand.Dispose()
            pConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Records the approval decision, approving user code and remark for each request in the list,
    ''' with the approval date set to SYSDATE. All rows are updated in one transaction, so one
    ''' failure rolls back the whole list. An empty list commits nothing and returns True.
    ''' </summary>
    Public Function MarkBedShift(ByVal BedShiftReqDtoLst As List(Of BedShiftRequestDto)) As Boolean
        Dim trans As Data.OleDb.OleDbTransaction
        Dim Clsset As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings
        Dim pCommand As New Data.OleDb.OleDbCommand
        Dim pConnection As New Data.OleDb.OleDbConnection
        Dim tmpString As String = ""
        Dim tmpEncrString As String = ""
        Dim tmpCodingValue As String = ""
        Dim tmpIntValfromTable As Integer = 0
        Dim strBedShiftRequestSlNo As String = ""


        Try
            pConnection.ConnectionString = Clsset.GetConnectionString()
            pConnection.Open()
            pCommand.Connection = pConnection
            trans = pConnection.BeginTransaction
            pCommand.Transaction = trans

            ' Each DTO must carry SerialNo, MultiHospitalCode, PatientNo and IpNumber, because
            ' these four values find its row.
            For Each BedShiftReqDto As BedShiftRequestDto In BedShiftReqDtoLst

                With BedShiftReqDto

                    ' The command is shared by every iteration, so the previous request's
                    ' parameters are cleared first.
                    pCommand.Parameters.Clear()
                    tmpString = "UPDATE BEDSHIFTREQUEST SET "
                    tmpString &= " BSC_REQNSAPPROVAL=?, "
                    pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.REQNSAPPROVAL, "")
                    tmpString &= " BSC_REQNSAPPUSCODE=?, "
                    pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.REQNSAPPUSCODE, "")
                    tmpString &= " BSD_REQNSAPPDATE=sysdate, "
                    tmpString &= " BSC_REQNSAPPREMARK=? "
                    pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.REQNSAPPREMARK, "")
                    tmpString &= " WHERE "
                    tmpString &= " BSC_SLNO=? AND "
                    pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.SerialNo, "")
                    tmpString &= " MH_CODE=? AND "
                    pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.MultiHospitalCode, "")
                    tmpString &= " PT_NO=? AND IP_NO=?"
                    pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.PatientNo, "")
                    pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(.IpNumber, "")
                    pCommand.CommandText = tmpString

                    ' The number of updated rows is not checked. A DTO that matches no row is
                    ' skipped silently, and the save still commits.
                    tmpIntValfromTable = pCommand.ExecuteNonQuery

                End With
            Next
            ' The commit runs only after every request in the list has been updated.
            trans.Commit()
            pConnection.Close()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Clsset.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name() + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name(), ex, "", "")
            Return False
        Finally
            pCommand.Dispose()
            pConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active room categories of hospital MhCode whose code or name contains
    ''' Search_Val, sorted by name. Unlike SearchRoomType, it has no 50-row limit.
    ''' </summary>
    Public Function SearchRoomCategory(Optional ByVal Search_Val As String = "", Optional ByVal MhCode As String = "") As DataTable
        Dim Result As New DataTable
        Dim Clsset As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings
        Dim pCommand As New Data.OleDb.OleDbCommand
        Dim pConnection As New Data.OleDb.OleDbConnection
        Dim strQry As String = ""
        Try
            pConnection.ConnectionString = Clsset.GetConnectionString()
            pConnection.Open()
            pCommand.Connection = pConnection
            strQry = "  SELECT "
            strQry &= "     ROOMCATEGORY.RC_CODE AS Room_CategoryCode,    "
            strQry &= "     ROOMCATEGORY.RCC_DESC AS Room_CategoryName  "
            strQry &= "     FROM ROOMCATEGORY "
            strQry &= "     WHERE ROOMCATEGORY.RCC_STATUS = 'Y'         "
            strQry &= "     AND RCC_MHCODE=? "
            pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(MhCode, "")
            ' The two placeholders both take Search_Val, so it is added twice after the hospital
            ' code, following the order in the text.
            strQry &= "     AND   ((ROOMCATEGORY.RC_CODE LIKE '%' || ? || '%') OR( ROOMCATEGORY.RCC_DESC LIKE '%' || ? || '%'))"
            pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(Search_Val, "")
            pCommand.Parameters.Add("", Data.OleDb.OleDbType.VarChar).Value = If(Search_Val, "")
            strQry &= "     ORDER BY ROOMCATEGORY.RCC_DESC "
            pCommand.CommandText = strQry
            Using dr As Data.OleDb.OleDbDataReader = pCommand.ExecuteReader
                Result.Load(dr)
            End Using
            Return Result
        Catch ex As Exception
            Clsset.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name() + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name(), ex, "", "")
            ' As in SearchRoomType, a failure is logged and Nothing is returned instead of an
            ' empty table.
            Return Nothing
        Finally
            pCommand.Dispose()
            pConnection.Dispose()
        End Try

    End Function
#End Region


End Class
