' Lists free observation beds and records or cancels an observation discharge against an Oracle
' database over OLE DB. Each public method opens its own connection from AppSettings and binds
' values through AddParameter in the same order as the ? marks in its SQL. On any exception it
' logs through SaveTextToFile and returns Nothing or "Failed". SaveDischarge and CancelDischarge
' mirror each other, each inside one transaction: save needs the visit flagged 'Y', moves it to
' 'D' and frees the beds, while cancel needs 'D', moves it back to 'Y' and occupies the beds
' again. GetDischarge reads the non-cancelled row that SaveDischarge writes.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Globalization


''' <summary>
''' Has no fields; every method creates and disposes its own connection and command, so no state
''' carries over between calls.
''' </summary>
Public Class CAObservationDAL

    ''' <summary>
    ''' Returns free beds for the hospital code mhcode, filtered by SearchBed against bed number or
    ''' room type. ChkDat "OP" gives observation beds only, and "OPIP" adds ward beds. Returns
    ''' Nothing on error.
    ''' </summary>
    Public Function GetObservationBedDetails(ByVal mhcode As String, ByVal ChkDat As String, Optional ByVal SearchBed As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objCon As OleDbConnection ' oleDbConnection
        Dim objCmd As New OleDbCommand
        objCon = New OleDbConnection
        Dim strSql As String = ""
        Dim dt As New DataTable
        Try
            objCon.ConnectionString = objAppSettings.GetConnectionString
            objCon.Open()
            objCmd.Connection = objCon


            ' The bed query is wrapped in the derived table BEDOPIP because the outer WHERE
            ' filters on the aliases Bed_Number and Room_Type, which the inner SELECT's own WHERE
            ' cannot reference.
            If ChkDat = "OP" Then
                strSql = "SELECT * FROM (SELECT to_char(BEDOP.BD_CODE) BD_CODE,BEDOP.BDC_DESC Bed_Number,'' Ward,CRC_DESC Room_Type,BEDOP.CRC_CODE RoomTypeCode,'OP' Type"
                strSql = strSql & " FROM BEDOP, CONSULTINGROOMMASTER"
                strSql = strSql & " WHERE BEDOP.CRC_CODE = CONSULTINGROOMMASTER.CRC_CODE AND BEDOP.BDC_STATUS = 'Y' AND BEDOP.BDC_OCCUPIED = 'N'"
                strSql = strSql & " AND BEDOP.BDC_MHCODE = ?)BEDOPIP"
                strSql = strSql & " WHERE "
                strSql = strSql & " (Bed_Number LIKE '%' || ? || '%') "
                strSql = strSql & " OR (Room_Type LIKE '%' || ? || '%') "
                strSql = strSql & " ORDER BY Bed_Number ASC "
                ' Three placeholders in text order: mhcode inside the subquery, then SearchBed
                ' once for each LIKE.
                AddParameter(objCmd, mhcode)
                AddParameter(objCmd, SearchBed)
                AddParameter(objCmd, SearchBed)
            End If

            ' Adds, through UNION ALL, ward beds that are active, available (BDC_OCCUP='A') and in
            ' a room type allowed for OP use. Both branches alias their columns to the same names
            ' so the outer filter and the caller see one shape; Type tells 'OP' rows from 'IP'
            ' rows, and Ward is blank for OP rows.
            If ChkDat = "OPIP" Then
                strSql = "SELECT * FROM (SELECT to_char(BEDOP.BD_CODE) BD_CODE,BEDOP.BDC_DESC Bed_Number,'' Ward,CRC_DESC Room_Type,BEDOP.CRC_CODE RoomTypeCode,'OP' Type"
                strSql = strSql & " FROM BEDOP, CONSULTINGROOMMASTER"
                strSql = strSql & " WHERE BEDOP.CRC_CODE = CONSULTINGROOMMASTER.CRC_CODE AND BEDOP.BDC_STATUS = 'Y' AND BEDOP.BDC_OCCUPIED = 'N'"
                strSql = strSql & " AND BEDOP.BDC_MHCODE = ?"
                strSql = strSql & " UNION ALL"
                strSql = strSql & " SELECT BED.BD_CODE BD_CODE,BED.BDC_NO Bed_Number,NURSTATION.NSC_ALIAS Ward,ROOMTYPE.RTC_ALIAS Room_Type,BED.RT_CODE RoomTypeCode,'IP' Type"
                strSql = strSql & " FROM BED,NURSTATION,ROOMTYPE"
                strSql = strSql & " WHERE BED.RT_CODE = ROOMTYPE.RT_CODE AND BED.NS_CODE = NURSTATION.NS_CODE AND BED.BDC_STATUS = 'Y' AND RTC_OP = 'Y'"
                strSql = strSql & " AND BDC_OCCUP='A' AND BED.BDC_MHCODE= ?) BEDOPIP"
                strSql = strSql & " WHERE "
                strSql = strSql & " (Bed_Number LIKE '%' || ? || '%') "
                strSql = strSql & " OR (Room_Type LIKE '%' || ? || '%') "
                strSql = strSql & " ORDER BY Bed_Number ASC "
                ' Four placeholders: mhcode once for each union branch, then SearchBed for the two
                ' LIKE filters. Adding them in a different order would bind the hospital code to a
                ' search pattern.
                AddParameter(objCmd, mhcode)
                AddParameter(objCmd, mhcode)
                AddParameter(objCmd, SearchBed)
                AddParameter(objCmd, SearchBed)
            End If
            ' For a ChkDat other than "OP" or "OPIP", neither block runs, so the command text
            ' stays empty and execution fails into the catch, which returns Nothing.
            objCmd.CommandText = strSql

            ' Load reads the whole result into the table, so the reader can be closed here and the
            ' table still returned after the connection is disposed.
            Using objDtr = objCmd.ExecuteReader
                dt.Load(objDtr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                        " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must tell Nothing (an error) apart from an empty table (no matching bed).
            Return Nothing

        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Records the observation discharge for one visit and frees its beds in a single transaction.
    ''' Returns "Success" after the commit, and "Failed" when the visit is not under observation or
    ''' any step throws.
    ''' </summary>
    Public Function SaveDischarge(ByVal CaDisEntryDto As CADisEntryDto) As String
        Dim objAppSettings As New AppSettings
        Dim objCon As New OleDbConnection '  oleDbConnection
        Dim objCmd As New OleDbCommand
        Dim objTrans As OleDbTransaction 'oleDbTransaction
        Dim rdIP As New DataTable
        Dim rdVISIT As New DataTable
        Dim strSql As String = ""
        Dim Bedcode As String
        Dim clinicalUser As String
        ' "0" is the same no-ward-bed marker that the NVL in the first query returns, so the
        ' ward-bed release below runs only for a real bed code.
        Bedcode = "0"
        clinicalUser = objAppSettings.GetClinicalUser()
        Try
            objCon.ConnectionString = objAppSettings.GetConnectionString
            objCon.Open()
            objCmd.Connection = objCon
            objTrans = objCon.BeginTransaction
            ' An OLE DB command on a connection with an open transaction must be enlisted in it,
            ' or execution throws; every later statement reuses this command and so joins the same
            ' transaction.
            objCmd.Transaction = objTrans
            ' Reads the visit's ward bed code; a null becomes '0' and controls the ROOMBLOCKING
            ' and BED updates near the end.
            strSql = "SELECT NVL(VISITDETL.BD_CODE,'0')BEDCODE FROM VISITDETL WHERE VISITDETL.PT_NO=? AND VISITDETL.VSC_SLNO=? AND VISITDETL.DO_CODE=? "
            objCmd.CommandText = strSql
            objCmd.Parameters.Clear()
            AddParameter(objCmd, CaDisEntryDto.PT_NO)
            AddParameter(objCmd, CaDisEntryDto.VSC_SLNO)
            AddParameter(objCmd, CaDisEntryDto.Do_Code)
            Bedcode = objCmd.ExecuteScalar
            ' Loads the visit only while it is still under observation ('Y') on that visit date.
            ' Its first row supplies the observation bed and room codes used below. The date is
            ' sent without time in invariant dd/MM/yyyy so it matches the TO_DATE mask whatever
            ' the thread culture.
            strSql = "SELECT * FROM VISITDETL WHERE PT_NO=? AND VSD_DATE=TO_DATE(?, 'dd/mm/yyyy') AND VISITDETL.VSC_OBSERVATION='Y' AND VISITDETL.VSC_SLNO=? AND VISITDETL.DO_CODE=? "
            objCmd.CommandText = strSql
            objCmd.Parameters.Clear()
            AddParameter(objCmd, CaDisEntryDto.PT_NO)
            AddParameter(objCmd, CaDisEntryDto.VSD_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            AddParameter(objCmd, CaDisEntryDto.VSC_SLNO)
            AddParameter(objCmd, CaDisEntryDto.Do_Code)
            Using objDtr = objCmd.ExecuteReader
                rdVISIT.Load(objDtr)
            End Using

            ' No row means no writes have been made, so "Failed" returns with nothing to commit. A
            ' second save of the same visit lands here because the visit is then flagged 'D'.
            If rdVISIT.Rows.Count <> 0 Then
                ' Looks for an existing discharge row for the visit, for example one left
                ' cancelled by CancelDischarge, so it is reused rather than duplicated. The
                ' clinical user value is prepended to the table name as it stands; a ? can bind
                ' only values, not names.
                strSql = "SELECT * FROM " & clinicalUser & "opdisentry "
                strSql = strSql & "WHERE PT_NO=? AND VSC_SLNO=? AND DO_CODE=?  "
                objCmd.CommandText = strSql
                objCmd.Parameters.Clear()
                AddParameter(objCmd, CaDisEntryDto.PT_NO)
                AddParameter(objCmd, CaDisEntryDto.VSC_SLNO)
                AddParameter(objCmd, CaDisEntryDto.Do_Code)
                Using objDtr = objCmd.ExecuteReader
                    rdIP.Load(objDtr)
                End Using
                objCmd.Parameters.Clear()
                If rdIP.Rows.Count > 0 Then
                    ' Reusing a row sets odc_cancel back to 'N', which makes it visible to
                    ' GetDischarge again.
                    strSql = " Update " & clinicalUser & "opdisentry set odc_cancel='N', EDT_DATE=sysdate, "
                    strSql = strSql & " US_CODE=?, "
                    strSql = strSql & " ENT_DATE=sysdate, "
                    strSql = strSql & " ODC_DOCODE=?, "
                    strSql = strSql & " ODC_DISDATE=to_date( ?,'dd/MM/yyyy hh24:mi:ss'),"
                    strSql = strSql & " ODC_DISTYPE=?,ODC_MHCODE=?, "
                    strSql = strSql & " ODC_REMARKS=?, VSC_BDCODE=?,VSC_ROOMCODE=?"
                    strSql = strSql & " Where PT_NO=? AND VSC_SLNO=? "
                    strSql = strSql & " AND DO_CODE=?"
                    ' Eleven values: the eight SET placeholders in order, then the three key
                    ' columns of the WHERE.
                    AddParameter(objCmd, CaDisEntryDto.UserCode)
                    AddParameter(objCmd, CaDisEntryDto.ODC_DOCODE)
                    ' HH gives 24-hour time to match hh24 in the SQL; 2:05:09 PM is sent as
                    ' 14:05:09.
                    AddParameter(objCmd, CaDisEntryDto.ODC_DISDATE.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
                    AddParameter(objCmd, CaDisEntryDto.ODC_DISTYPE)
                    AddParameter(objCmd, CaDisEntryDto.ODC_MHCODE)
                    AddParameter(objCmd, CaDisEntryDto.ODC_REMARKS)
                    AddParameter(objCmd, rdVISIT.Rows(0).Item("VSC_BDCODE"))
                    AddParameter(objCmd, rdVISIT.Rows(0).Item("VSC_ROOMCODE"))
                    AddParameter(objCmd, CaDisEntryDto.PT_NO)
                    AddParameter(objCmd, CaDisEntryDto.VSC_SLNO)
                    AddParameter(objCmd, CaDisEntryDto.Do_Code)
                Else
                    ' A new row takes twelve values, in the order of the column list. VSD_DATE is
                    ' sent here with its time part, unlike the date-only lookup above.
                    strSql = " INSERT INTO " & clinicalUser & "opdisentry (PT_NO, VSC_SLNO, DO_CODE, VSD_DATE, US_CODE, "
                    strSql = strSql & "     ENT_DATE, EDT_DATE, ODC_DOCODE, ODC_DISDATE, "
                    strSql = strSql & "     ODC_DISTYPE, ODC_MHCODE, ODC_REMARKS,VSC_BDCODE,VSC_ROOMCODE)"
                    strSql = strSql & "     VALUES (?,"
                    strSql = strSql & "             ?, "
                    strSql = strSql & "             ?, "
                    strSql = strSql & "             to_date( ?,'dd/MM/yyyy hh24:mi:ss'),"
                    strSql = strSql & "             ?, "
                    strSql = strSql & "             sysdate,"
                    strSql = strSql & "             sysdate,"
                    strSql = strSql & "            ?,to_date( ?,'dd/MM/yyyy hh24:mi:ss'),"
                    strSql = strSql & "          ?,?,?,?,? )"
                    AddParameter(objCmd, CaDisEntryDto.PT_NO)
                    AddParameter(objCmd, CaDisEntryDto.VSC_SLNO)
                    AddParameter(objCmd, CaDisEntryDto.Do_Code)
                    AddParameter(objCmd, CaDisEntryDto.VSD_DATE.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
                    AddParameter(objCmd, CaDisEntryDto.UserCode)
                    AddParameter(objCmd, CaDisEntryDto.ODC_DOCODE)
                    AddParameter(objCmd, CaDisEntryDto.ODC_DISDATE.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
                    AddParameter(objCmd, CaDisEntryDto.ODC_DISTYPE)
                    AddParameter(objCmd, CaDisEntryDto.ODC_MHCODE)
                    AddParameter(objCmd, CaDisEntryDto.ODC_REMARKS)
                    AddParameter(objCmd, rdVISIT.Rows(0).Item("VSC_BDCODE"))
                    AddParameter(objCmd, rdVISIT.Rows(0).Item("VSC_ROOMCODE"))
                End If
                ' Runs whichever of the UPDATE or INSERT was built, with the parameters added in
                ' that branch.
                objCmd.CommandText = strSql
                objCmd.ExecuteNonQuery()

                strSql = ""
                ' Flag 'D' ends the observation; it is the state CancelDischarge requires before
                ' it can undo this save.
                strSql = "  UPDATE VISITDETL SET VISITDETL.VSC_OBSERVATION='D' "
                strSql = strSql & "WHERE PT_NO=? AND VISITDETL.VSC_SLNO=? AND VISITDETL.DO_CODE=?  "
                objCmd.CommandText = strSql
                objCmd.Parameters.Clear()
                AddParameter(objCmd, CaDisEntryDto.PT_NO)
                AddParameter(objCmd, CaDisEntryDto.VSC_SLNO)
                AddParameter(objCmd, CaDisEntryDto.Do_Code)
                objCmd.ExecuteNonQuery()

                strSql = ""
                ' Frees the observation bed named by the visit row's VSC_BDCODE.
                strSql = "UPDATE BEDOP SET BDC_OCCUPIED='N', BDD_EDDATE=sysdate "
                strSql = strSql & " WHERE BD_CODE=? "
                objCmd.CommandText = strSql
                objCmd.Parameters.Clear()
                AddParameter(objCmd, rdVISIT.Rows(0).Item("VSC_BDCODE"))
                objCmd.ExecuteNonQuery()

                ' Only for a visit with a ward bed: the CA-module blocking that is still open for
                ' this patient, bed and hospital is marked released.
                If Bedcode <> "0" Then
                    strSql = " UPDATE ROOMBLOCKING SET RBC_RELEASED='Y',RBD_RELEASEDDT=sysdate,RBC_RELEASEUSCODE=?"
                    strSql = strSql & " WHERE ROOMBLOCKING.PT_NO=? AND ROOMBLOCKING.RBC_MODULE = 'CA'"
                    strSql = strSql & " AND ROOMBLOCKING.BD_CODE=? AND ROOMBLOCKING.RBC_RELEASED='N' AND ROOMBLOCKING.RBC_MHCODE=? "
                    objCmd.CommandText = strSql
                    objCmd.Parameters.Clear()
                    AddParameter(objCmd, CaDisEntryDto.US_CODE)
                    AddParameter(objCmd, CaDisEntryDto.PT_NO)
                    AddParameter(objCmd, Bedcode)
                    AddParameter(objCmd, CaDisEntryDto.ODC_MHCODE)
                    objCmd.ExecuteNonQuery()

                    ' The ward bed returns to available only if it is still blocked ('B'), so a
                    ' bed whose state has since changed is left alone.
                    strSql = "UPDATE BED SET BDC_OCCUP='A',BDC_OPOCCUPIED='N' WHERE BED.BD_CODE=? AND BED.BDC_OCCUP='B' AND BED.BDC_MHCODE=?"
                    objCmd.CommandText = strSql
                    objCmd.Parameters.Clear()
                    AddParameter(objCmd, Bedcode)
                    AddParameter(objCmd, CaDisEntryDto.ODC_MHCODE)
                    objCmd.ExecuteNonQuery()
                End If

                ' Commit comes after every write, so an exception at any earlier step rolls all of
                ' them back together.
                objTrans.Commit()
                objCon.Close()
                Return "Success"
            Else
                Return "Failed"
            End If
        Catch ex As Exception
            ' objTrans is still Nothing if the failure came before BeginTransaction, for example
            ' when Open throws.
            If objTrans IsNot Nothing Then objTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                                                  " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                                                  " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                                                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "Failed"
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the non-cancelled discharge rows for the visit keys. The table is empty when none
    ''' exists or the discharge was cancelled, and Nothing on error.
    ''' </summary>
    Public Function GetDischarge(ByVal PT_NO As String, ByVal VSC_SLNO As String, ByVal Do_Code As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objCon As New OleDbConnection '  oleDbConnection
        Dim objCmd As New OleDbCommand

        Dim rdIP As New DataTable
        Dim strSql As String = ""
        Dim clinicalUser As String
        clinicalUser = objAppSettings.GetClinicalUser()

        Try

            objCon.ConnectionString = objAppSettings.GetConnectionString
            objCon.Open()
            objCmd.Connection = objCon
            strSql = "SELECT * FROM " & clinicalUser & "opdisentry WHERE PT_NO=? AND VSC_SLNO=? AND DO_CODE=? AND odc_cancel= 'N' "
            objCmd.CommandText = strSql
            AddParameter(objCmd, PT_NO)
            AddParameter(objCmd, VSC_SLNO)
            AddParameter(objCmd, Do_Code)
            Using objDtr = objCmd.ExecuteReader
                rdIP.Load(objDtr)
            End Using
            Return rdIP
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                                                " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                                                " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                                                System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Undoes a SaveDischarge for one visit in a single transaction and returns "Success" or
    ''' "Failed" the same way.
    ''' </summary>
    Public Function CancelDischarge(ByVal CaDisEntryDto As CADisEntryDto) As String
        Dim objAppSettings As New AppSettings
        Dim objCon As New OleDbConnection '  oleDbConnection
        Dim objCmd As New OleDbCommand
        Dim objTrans As OleDbTransaction 'oleDbTransaction
        Dim rdVISIT As New DataTable
        Dim strSql As String = ""
        Dim Bedcode As String
        Dim clinicalUser As String
        Bedcode = "0"
        clinicalUser = objAppSettings.GetClinicalUser()
        Try
            objCon.ConnectionString = objAppSettings.GetConnectionString
            objCon.Open()
            objCmd.Connection = objCon
            objTrans = objCon.BeginTransaction
            objCmd.Transaction = objTrans
            strSql = "SELECT NVL(VISITDETL.BD_CODE,'0')BEDCODE FROM VISITDETL WHERE VISITDETL.PT_NO=? AND VISITDETL.VSC_SLNO=? AND VISITDETL.DO_CODE=? "
            objCmd.CommandText = strSql
            objCmd.Parameters.Clear()
            AddParameter(objCmd, CaDisEntryDto.PT_NO)
            AddParameter(objCmd, CaDisEntryDto.VSC_SLNO)
            AddParameter(objCmd, CaDisEntryDto.Do_Code)
            Bedcode = objCmd.ExecuteScalar
            ' Requires flag 'D', meaning a prior successful save; otherwise the method returns
            ' "Failed" without writing.
            strSql = "SELECT * FROM VISITDETL WHERE PT_NO=? AND VSD_DATE=TO_DATE(?, 'dd/mm/yyyy') AND VISITDETL.VSC_OBSERVATION='D' AND VISITDETL.VSC_SLNO=? AND VISITDETL.DO_CODE=? "
            objCmd.CommandText = strSql
            objCmd.Parameters.Clear()
            AddParameter(objCmd, CaDisEntryDto.PT_NO)
            AddParameter(objCmd, CaDisEntryDto.VSD_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            AddParameter(objCmd, CaDisEntryDto.VSC_SLNO)
            AddParameter(objCmd, CaDisEntryDto.Do_Code)
            Using objDtr = objCmd.ExecuteReader
                rdVISIT.Load(objDtr)
            End Using


            If rdVISIT.Rows.Count <> 0 Then

                ' Marks the discharge cancelled and clears its discharge date but keeps the row,
                ' so a later SaveDischarge updates it instead of inserting. The odc_cancel='N'
                ' filter leaves an already cancelled row untouched.
                strSql = " Update " & clinicalUser & "opdisentry set odc_cancel='Y', EDT_DATE=sysdate, "
                strSql = strSql & " ODC_DISDATE=''"
                strSql = strSql & " Where PT_NO=? AND VSC_SLNO=? "
                strSql = strSql & " AND DO_CODE=? AND odc_cancel='N' "
                objCmd.CommandText = strSql
                objCmd.Parameters.Clear()
                AddParameter(objCmd, CaDisEntryDto.PT_NO)
                AddParameter(objCmd, CaDisEntryDto.VSC_SLNO)
                AddParameter(objCmd, CaDisEntryDto.Do_Code)
                objCmd.ExecuteNonQuery()

                strSql = ""
                ' Restoring 'Y' puts the visit back into the state SaveDischarge requires, so save
                ' and cancel can alternate.
                strSql = "  UPDATE VISITDETL SET VISITDETL.VSC_OBSERVATION='Y' "
                strSql = strSql & "WHERE PT_NO=? AND VISITDETL.VSC_SLNO=? AND VISITDETL.DO_CODE=?  "
                objCmd.CommandText = strSql
                objCmd.Parameters.Clear()
                AddParameter(objCmd, CaDisEntryDto.PT_NO)
                AddParameter(objCmd, CaDisEntryDto.VSC_SLNO)
                AddParameter(objCmd, CaDisEntryDto.Do_Code)
                objCmd.ExecuteNonQuery()


                ' The observation bed is always marked occupied again, as SaveDischarge freed it.
                ' When the visit has a ward bed, that bed is also marked blocked ('B') again.
                strSql = ""
                strSql = "UPDATE BEDOP SET BDC_OCCUPIED='Y', BDD_EDDATE=sysdate "
                strSql = strSql & " WHERE BD_CODE=? "
                objCmd.CommandText = strSql
                objCmd.Parameters.Clear()
                AddParameter(objCmd, rdVISIT.Rows(0).Item("VSC_BDCODE"))
                objCmd.ExecuteNonQuery()

                If Bedcode <> "0" Then
                    strSql = "UPDATE BED SET BDC_OCCUP='B',BDD_EDDATE=sysdate"
                    strSql = strSql & " WHERE BD_CODE=?"
                    objCmd.CommandText = strSql
                    objCmd.Parameters.Clear()
                    AddParameter(objCmd, rdVISIT.Rows(0).Item("BD_CODE"))
                    objCmd.ExecuteNonQuery()
                End If


                ' As in SaveDischarge, every change commits together or is rolled back in the
                ' catch.
                objTrans.Commit()
                objCon.Close()
                Return "Success"
            Else
                Return "Failed"
            End If
        Catch ex As Exception
            If objTrans IsNot Nothing Then objTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                 " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                 " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                 System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "Failed"
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function

    ' Adds a positional OLE DB parameter; a missing value is sent as NULL.
    Private Shared Sub AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        If value Is Nothing Then
            value = DBNull.Value
        End If
        ' The "?" name only fills a slot; OLE DB binds by the order of the Add calls. AddWithValue
        ' takes the parameter type from the .NET type of the value.
        cmd.Parameters.AddWithValue("?", value)
    End Sub

End Class
