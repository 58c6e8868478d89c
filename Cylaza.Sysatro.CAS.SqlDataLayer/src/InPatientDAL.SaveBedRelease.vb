' Releases a patient's bed allocation in the RMALL table of an Oracle database over OleDb, inside
' one transaction. It returns True only when every statement succeeds and the transaction commits.
' The single method branches on the request's allocation type. For "B" it stamps release details
' on the matching existing row. For "P" it closes the existing "P" rows and re-creates "B" rows
' under the request's serial number: every "B" row, or only the bystander's bed when one is given.
' With multi-occupancy on, the other patients on the bed get a fresh row under that serial number
' and their old row is closed. One command object is reused throughout, and any exception rolls
' back, is logged and yields False.
Imports System
Imports System.IO
Imports System.Reflection
Imports System.Data
Imports System.Data.SqlClient

Imports Cylaza.Framework
Imports Cylaza.Data
Imports Cylaza.Security
Imports Cylaza.Sysatro.CAS.Core
Imports Microsoft.ApplicationBlocks
Imports Microsoft.VisualBasic
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Globalization



Imports System.Data.OracleClient

Partial Public Class InPatientDAL

    ''' <summary>
    ''' ReleaseBeds carries the releasing patient, the new serial number (Slno), the row being
    ''' released (CurrentSlno), the release time, audit module names and an optional package code.
    ''' _ExistBeddata holds the patient's current RMALL allocations, and _ExistPntsLst holds the
    ''' rows of every patient on the bed. _MultiOccup is "Y" only when co-occupants must be moved
    ''' too. ByStanderDto is read only in the "P" branch. All statements share one transaction, so
    ''' either all of them persist or none do.
    ''' </summary>
    Public Function SaveBedRelease(ByVal ReleaseBeds As BedAllocationDto, ByVal _ExistBeddata As List(Of BedAllocationDto), ByVal _ExistPntsLst As DataTable, Optional ByVal _MultiOccup As String = "", Optional ByVal ByStanderDto As BedAllocationDto = Nothing) As Boolean

        ' Supplies the connection string, the client IP stamped into RMC_MACHINE, and the error
        ' log used in the Catch block.
        Dim Ac As New AppSettings
        Dim sql As String = ""
        Dim _xactNo As String = ""
        Dim i As Integer = 0
        Dim oTx As OleDbTransaction
        Dim ocmd As OleDbCommand = New OleDbCommand()
        Dim ocnx As OleDbConnection = New OleDbConnection()
        ' OleDb binds "?" placeholders by position, not by name. Every addParam call must
        ' therefore follow the order of the "?" marks in the SQL text being built, and
        ' Parameters.Clear must run before each new statement. Nothing and DBNull are sent as an
        ' empty string, so no parameter value is ever null. For example, addParam(Nothing) binds
        ' "".
        Dim addParam As Action(Of Object) = Sub(value) ocmd.Parameters.AddWithValue("?", If(value Is Nothing OrElse IsDBNull(value), CObj(""), value))

        Try
            ocnx.ConnectionString = Ac.GetConnectionString()
            ocnx.Open()
            ocmd.Connection = ocnx
            ' Every ExecuteScalar and ExecuteNonQuery below runs on this transaction through
            ' ocmd.Transaction. Nothing becomes permanent until the Commit after the Select Case.
            oTx = ocnx.BeginTransaction

            ocmd.Transaction = oTx


            ' Committed : release flag with Blank and Bed nos

            Dim _relDate As String = ReleaseBeds.OccupyDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
            ocmd.Parameters.Clear()
            ' Computes the next allocation number for the releasing patient. If that patient's
            ' rows hold rmn_no 1, 2 and 3, the result is "4". With no rows, MAX gives NULL,
            ' ExecuteScalar returns DBNull, and ToString turns that into an empty string. The
            ' value is used only by the inserts in the "P" branch, and every one of them reuses
            ' it.
            sql = "select max(rmn_no)+1 from rmall where IP_NO=?"
            addParam(ReleaseBeds.IpNo)
            ocmd.CommandText = sql
            Dim _stNoAlct As String = ocmd.ExecuteScalar().ToString

            ' Only "B" and "P" release types are handled. Any other value leaves the Select Case
            ' through Case Else.
            Select Case ReleaseBeds.AllocationType
                Case "B"

                    Dim bedNo As String = ""

                    ' Only the "B" row whose Slno equals ReleaseBeds.CurrentSlno is closed. Other
                    ' rows in the list are left untouched.
                    For Each ExitCheck In _ExistBeddata
                        If ExitCheck.AllocationType = "B" Then
                            If ExitCheck.Slno = ReleaseBeds.CurrentSlno Then

                                ocmd.Parameters.Clear()
                                sql = "UPDATE RMALL"
                                ' The release date is embedded as a literal, not a parameter. It
                                ' was formatted above with the invariant culture, so the AM/PM
                                ' marker matches Oracle's 'hh:mi:ss am' mask. For example,
                                ' 14:05:09 becomes "02:05:09 PM". The same literal is reused by
                                ' every statement in this method.
                                sql = sql & "   SET  RMD_RELESEDATE=to_date('" & _relDate & "','dd/MM/yyyy hh:mi:ss am'),"
                                sql = sql & "   RMC_RELESETYPE='R',RMC_UPDATEDFROM='R', "
                                ' In this branch the released row keeps no link to a follow-on
                                ' serial number. The "P" branch instead stores ReleaseBeds.Slno in
                                ' RMC_RLNO.
                                sql = sql & "   RMC_RLNO='', "
                                sql = sql & " RMC_MACHINE=?,RMC_OSUSER=?,RMC_UPDMODULE=?"
                                addParam(Ac.GetClientIPAddress)
                                addParam(Environment.UserName)
                                addParam(ReleaseBeds.UPDMODULE)
                                sql = sql & "   WHERE RM_SLNO=?"
                                addParam(ExitCheck.Slno)
                                sql = sql & "   AND  IP_NO=?"
                                addParam(ReleaseBeds.IpNo)
                                sql = sql & "   AND  RMC_OCCUPBY=?"
                                addParam(ExitCheck.AllocationType)

                                ocmd.CommandText = sql
                                i = ocmd.ExecuteNonQuery()


                            End If
                        End If
                    Next
                    ' When the bed is shared, each other patient's allocation is transferred. A
                    ' new row is opened under ReleaseBeds.Slno and the patient's old row is closed
                    ' with release type 'T'. If the table has no rows, nothing else happens.
                    If _MultiOccup = "Y" Then
                        If _ExistPntsLst.Rows.Count > 0 Then
                            For Each dtRow In _ExistPntsLst.Rows
                                ' Skips the releasing patient, whose rows were handled above. The
                                ' comparison is on the string form of IP_NO.
                                If dtRow("IP_NO").ToString() <> ReleaseBeds.IpNo Then
                                    ocmd.Parameters.Clear()
                                    ' Each co-occupant gets its own next allocation number,
                                    ' computed per patient just as for the releasing patient.
                                    sql = "select max(rmn_no)+1 from rmall where IP_NO=?"
                                    addParam(dtRow("IP_NO").ToString())
                                    ocmd.CommandText = sql
                                    Dim _NewstNoAlct As String = ocmd.ExecuteScalar().ToString

                                    ocmd.Parameters.Clear()
                                    ' The new row starts at the release time with occupy type 'T'.
                                    ' It has no release date or type yet, and it keeps the
                                    ' co-occupant's bed, occupant kind, room category and room
                                    ' type from the DataTable row.
                                    sql = " INSERT INTO RMALL( "
                                    sql = sql & " RM_SLNO, IP_NO, BD_CODE,  "
                                    sql = sql & " RMD_OCCUPDATE,"
                                    sql = sql & " RMC_OCCUPTYPE, "
                                    sql = sql & " RMD_RELESEDATE, RMC_RELESETYPE, RMC_OCCUPBY, RMC_RLNO,US_CODE,RMN_NO,RMC_MHCODE,RMC_UPDATEDFROM,RMC_RCCODE,RMC_RTCODE, "
                                    sql = sql & " RMC_MACHINE,RMC_OSUSER,RMC_INSMODULE,BDC_HOUR,BDC_MINHOUR,PK_CODE) VALUES ( "

                                    sql = sql & "? ,"
                                    addParam(ReleaseBeds.Slno)
                                    sql = sql & "?,"
                                    addParam(dtRow("IP_NO"))
                                    sql = sql & "?,"
                                    addParam(dtRow("BD_CODE"))
                                    sql = sql & " to_date('" & _relDate & "','dd/MM/yyyy hh:mi:ss am'), "
                                    sql = sql & "'T', "
                                    sql = sql & "'', "
                                    sql = sql & "'', "
                                    sql = sql & "?, "
                                    addParam(dtRow("RMC_OCCUPBY"))
                                    sql = sql & "'', "
                                    sql = sql & "?, "
                                    addParam(ReleaseBeds.UserCode)
                                    ' The allocation number is concatenated as a quoted literal.
                                    ' The three "?" marks that follow take MultiHospitalCode,
                                    ' RMC_RCCODE and RMC_RTCODE in that order, with 'A' fixed for
                                    ' RMC_UPDATEDFROM in between.
                                    sql = sql & "'" & _NewstNoAlct & "',?,'A',?,?,"
                                    addParam(ReleaseBeds.MultiHospitalCode)
                                    addParam(dtRow("RMC_RCCODE"))
                                    addParam(dtRow("RMC_RTCODE"))
                                    ' The three placeholders take the client IP, OS user and
                                    ' insert module. BDC_HOUR and BDC_MINHOUR are fixed to 'N' and
                                    ' '0'.
                                    sql = sql & " ?,?,?,'N','0',"
                                    addParam(Ac.GetClientIPAddress)
                                    addParam(Environment.UserName)
                                    addParam(ReleaseBeds.INSMODULE)

                                    ' The placeholder is added only when the row has a package
                                    ' code. Otherwise an empty literal closes the VALUES list,
                                    ' keeping the placeholder count equal to the parameters added.
                                    If Not IsDBNull(dtRow("PK_CODE")) Then
                                        sql = sql & " ?)"
                                        addParam(dtRow("PK_CODE"))
                                    Else
                                        sql = sql & " '') "
                                    End If


                                    ocmd.CommandText = sql
                                    i = ocmd.ExecuteNonQuery()

                                    ocmd.Parameters.Clear()
                                    ' Closes the co-occupant's previous row with release type 'T'.
                                    ' RMC_RLNO points it at ReleaseBeds.Slno, the serial number of
                                    ' the row just inserted.
                                    sql = "UPDATE RMALL "
                                    sql = sql & " SET RMD_RELESEDATE=to_date('" & _relDate & "','dd/MM/yyyy hh:mi:ss am'),RMC_RELESETYPE='T',RMC_RLNO=?,"
                                    addParam(ReleaseBeds.Slno)
                                    sql = sql & " RMC_UPDATEDFROM='R',"
                                    sql = sql & " RMC_MACHINE=?,RMC_OSUSER=?,RMC_UPDMODULE=?"
                                    addParam(Ac.GetClientIPAddress)
                                    addParam(Environment.UserName)
                                    addParam(ReleaseBeds.UPDMODULE)
                                    ' The old row is matched by its own RM_SLNO, patient, occupant
                                    ' kind and the request's hospital code. The affected-row count
                                    ' is not checked, so a row that no longer matches is silently
                                    ' skipped.
                                    sql = sql & " WHERE RM_SLNO=? AND IP_NO=? AND RMC_OCCUPBY=? AND RMC_MHCODE=?"
                                    addParam(dtRow("RM_SLNO"))
                                    addParam(dtRow("IP_NO"))
                                    addParam(dtRow("RMC_OCCUPBY"))
                                    addParam(ReleaseBeds.MultiHospitalCode)

                                    ocmd.CommandText = sql
                                    ocmd.ExecuteNonQuery()

                                End If

                            Next
                        End If
                    End If


                ' The "P" branch closes each existing "P" allocation. It also re-creates each
                ' affected "B" allocation as a new row under ReleaseBeds.Slno, using the single
                ' allocation number computed before the Select Case.
                Case "P"
                    Dim _letestime As DateTime = System.DateTime.Now
                    For Each exitdto As BedAllocationDto In _ExistBeddata

                        ' Every "P" row in the list is released with type 'R' and linked to
                        ' ReleaseBeds.Slno. There is no CurrentSlno filter here.
                        If exitdto.AllocationType = "P" Then
                            ocmd.Parameters.Clear()
                            sql = "UPDATE RMALL SET RMC_UPDATEDFROM='R',RMD_RELESEDATE=to_date('" & _relDate & "','dd/MM/yyyy hh:mi:ss am'),RMC_RELESETYPE='R',RMC_RLNO=?,"
                            addParam(ReleaseBeds.Slno)
                            sql = sql & " RMC_MACHINE=?,RMC_OSUSER=?,RMC_UPDMODULE=?"
                            addParam(Ac.GetClientIPAddress)
                            addParam(Environment.UserName)
                            addParam(ReleaseBeds.UPDMODULE)
                            sql = sql & "  WHERE RM_SLNO=? AND IP_NO=? AND RMC_OCCUPBY=?"
                            addParam(exitdto.Slno)
                            addParam(ReleaseBeds.IpNo)
                            addParam(exitdto.AllocationType)
                            ocmd.CommandText = sql
                            ocmd.ExecuteNonQuery()
                        ElseIf exitdto.AllocationType = "B" Then
                            ' With a bystander given, a "B" row is processed only when its bed
                            ' number, room category and room type all equal the bystander's.
                            ' Non-matching "B" rows are left unchanged.
                            If Not IsNothing(ByStanderDto) Then
                                If ByStanderDto.BedNo = exitdto.BedNo AndAlso ByStanderDto.RoomCategory = exitdto.RoomCategory AndAlso ByStanderDto.RoomType = exitdto.RoomType Then
                                    ' The package check runs only when the request carries a
                                    ' package code. PackageBedAvail is called with the package
                                    ' code, the bed number and the patient number.
                                    If ReleaseBeds.pkCode <> "" Then
                                        ocmd.Parameters.Clear()
                                        sql = "select PackageBedAvail(?,?,?)" & "  from dual"
                                        addParam(ReleaseBeds.pkCode)
                                        addParam(exitdto.BedNo)
                                        addParam(ReleaseBeds.IpNo)

                                        ocmd.CommandText = sql
                                        ' A DBNull result counts as 0. Any result of 0 or less
                                        ' clears pkCode on ReleaseBeds, so the insert below stores
                                        ' an empty PK_CODE. Because the cleared value stays on
                                        ' ReleaseBeds, later "B" rows in this loop skip the check
                                        ' and also get an empty PK_CODE.
                                        Dim _pkSt As Integer = IIf(Not IsDBNull(ocmd.ExecuteScalar), ocmd.ExecuteScalar, 0)
                                        If _pkSt <= 0 Then
                                            ReleaseBeds.pkCode = ""
                                        End If
                                    End If

                                    ' Closes the existing "B" row the same way as the "P" rows:
                                    ' release type 'R' and RMC_RLNO set to ReleaseBeds.Slno.
                                    ocmd.Parameters.Clear()
                                    sql = "UPDATE RMALL SET RMC_UPDATEDFROM='R',RMD_RELESEDATE=to_date('" & _relDate & "','dd/MM/yyyy hh:mi:ss am'),RMC_RELESETYPE='R',RMC_RLNO=?, RMC_MACHINE=?,RMC_OSUSER=?,RMC_UPDMODULE=? WHERE RM_SLNO=? AND IP_NO=? AND RMC_OCCUPBY=?"
                                    addParam(ReleaseBeds.Slno)
                                    addParam(Ac.GetClientIPAddress)
                                    addParam(Environment.UserName)
                                    addParam(ReleaseBeds.UPDMODULE)
                                    addParam(exitdto.Slno)
                                    addParam(ReleaseBeds.IpNo)
                                    addParam(exitdto.AllocationType)
                                    ocmd.CommandText = sql
                                    ocmd.ExecuteNonQuery()


                                    ' Re-opens the bed as a new row under ReleaseBeds.Slno,
                                    ' starting at the release time. The occupy type is 'C' and the
                                    ' occupant kind is 'P', and the bed, room category and room
                                    ' type come from the closed row.
                                    ocmd.Parameters.Clear()
                                    sql = " INSERT INTO RMALL( "
                                    sql = sql & "   RM_SLNO, IP_NO, BD_CODE,  "
                                    sql = sql & "    RMD_OCCUPDATE,"
                                    sql = sql & " RMC_OCCUPTYPE, "
                                    sql = sql & "   RMD_RELESEDATE, RMC_RELESETYPE, RMC_OCCUPBY, RMC_RLNO,US_CODE,RMN_NO,RMC_MHCODE,RMC_UPDATEDFROM,RMC_RCCODE,RMC_RTCODE, "
                                    sql = sql & " RMC_MACHINE,RMC_OSUSER,RMC_INSMODULE,BDC_HOUR,BDC_MINHOUR,PK_CODE) VALUES ( "

                                    sql = sql & "? ,"
                                    addParam(ReleaseBeds.Slno)
                                    sql = sql & "?,"
                                    addParam(ReleaseBeds.IpNo)
                                    sql = sql & "?,"
                                    addParam(exitdto.BedNo)
                                    sql = sql & " to_date('" & _relDate & "','dd/MM/yyyy hh:mi:ss am'), "
                                    sql = sql & "'C', "
                                    sql = sql & "'', "
                                    sql = sql & "'', "
                                    sql = sql & "'P', "
                                    sql = sql & "'', "
                                    sql = sql & "?, "
                                    addParam(ReleaseBeds.UserCode)
                                    ' Every row inserted in this branch uses the same allocation
                                    ' number, computed once before the Select Case.
                                    sql = sql & "'" & _stNoAlct & "',?,'A',?,?,"
                                    addParam(ReleaseBeds.MultiHospitalCode)
                                    addParam(exitdto.RoomCategory)
                                    addParam(exitdto.RoomType)
                                    sql = sql & " ?,?,?,'N','0',"
                                    addParam(Ac.GetClientIPAddress)
                                    addParam(Environment.UserName)
                                    addParam(ReleaseBeds.INSMODULE)
                                    ' The PK_CODE placeholder is added only if pkCode survived the
                                    ' package check above. This keeps the placeholder count
                                    ' matched with the parameters.
                                    If ReleaseBeds.pkCode <> "" Then
                                        sql = sql & "?)"
                                        addParam(ReleaseBeds.pkCode)
                                    Else
                                        sql = sql & "'')"
                                    End If

                                    ocmd.CommandText = sql
                                    i = ocmd.ExecuteNonQuery()

                                End If
                            Else
                                ' Without a bystander, every "B" row in the list goes through the
                                ' same package check, close and re-insert sequence as the
                                ' bystander path.
                                If ReleaseBeds.pkCode <> "" Then
                                    ocmd.Parameters.Clear()
                                    sql = "select PackageBedAvail(?,?,?)" & "  from dual"
                                    addParam(ReleaseBeds.pkCode)
                                    addParam(exitdto.BedNo)
                                    addParam(ReleaseBeds.IpNo)
                                    ocmd.CommandText = sql
                                    Dim _pkSt As Integer = IIf(Not IsDBNull(ocmd.ExecuteScalar), ocmd.ExecuteScalar, 0)
                                    If _pkSt <= 0 Then
                                        ReleaseBeds.pkCode = ""
                                    End If
                                End If
                                ' Release type 'R' with RMC_RLNO set to the new serial number,
                                ' matching the bystander path.
                                ocmd.Parameters.Clear()
                                sql = "UPDATE RMALL SET RMC_UPDATEDFROM='R',RMD_RELESEDATE=to_date('" & _relDate & "','dd/MM/yyyy hh:mi:ss am'),RMC_RELESETYPE='R',RMC_RLNO=?,"
                                addParam(ReleaseBeds.Slno)
                                sql = sql & " RMC_MACHINE=?,RMC_OSUSER=?,RMC_UPDMODULE=?"
                                addParam(Ac.GetClientIPAddress)
                                addParam(Environment.UserName)
                                addParam(ReleaseBeds.UPDMODULE)
                                sql = sql & "  WHERE RM_SLNO=? AND IP_NO=? AND RMC_OCCUPBY=?"
                                addParam(exitdto.Slno)
                                addParam(ReleaseBeds.IpNo)
                                addParam(exitdto.AllocationType)
                                ocmd.CommandText = sql
                                ocmd.ExecuteNonQuery()

                                'insert block for new entry with P flag and blank in block table

                                ocmd.Parameters.Clear()
                                ' Same column layout and fixed values as the bystander-path
                                ' insert. The package code is included only while pkCode is
                                ' non-empty.
                                sql = " INSERT INTO RMALL( "
                                sql = sql & "   RM_SLNO, IP_NO, BD_CODE,  "
                                sql = sql & "  RMD_OCCUPDATE,"
                                sql = sql & " RMC_OCCUPTYPE, "
                                sql = sql & "   RMD_RELESEDATE, RMC_RELESETYPE, RMC_OCCUPBY, RMC_RLNO,US_CODE,RMN_NO,RMC_MHCODE,RMC_UPDATEDFROM,RMC_RCCODE,RMC_RTCODE, "
                                sql = sql & " RMC_MACHINE,RMC_OSUSER,RMC_INSMODULE,BDC_HOUR,BDC_MINHOUR,PK_CODE) VALUES ( "

                                sql = sql & "? ,"
                                addParam(ReleaseBeds.Slno)
                                sql = sql & "?,"
                                addParam(ReleaseBeds.IpNo)
                                sql = sql & "?,"
                                addParam(exitdto.BedNo)
                                sql = sql & " to_date('" & _relDate & "','dd/MM/yyyy hh:mi:ss am'), "
                                sql = sql & "'C', "
                                sql = sql & "'', "
                                sql = sql & "'', "
                                sql = sql & "'P', "
                                sql = sql & "'', "
                                sql = sql & "?, "
                                addParam(ReleaseBeds.UserCode)
                                sql = sql & "'" & _stNoAlct & "',?,'A',?,?,"
                                addParam(ReleaseBeds.MultiHospitalCode)
                                addParam(exitdto.RoomCategory)
                                addParam(exitdto.RoomType)
                                sql = sql & " ?,?,?,'N','0',"
                                addParam(Ac.GetClientIPAddress)
                                addParam(Environment.UserName)
                                addParam(ReleaseBeds.INSMODULE)
                                If ReleaseBeds.pkCode <> "" Then
                                    sql = sql & "?)"
                                    addParam(ReleaseBeds.pkCode)
                                Else
                                    sql = sql & "'')"
                                End If

                                ocmd.CommandText = sql
                                i = ocmd.ExecuteNonQuery()

                            End If
                        End If

                    Next

                    ' Identical co-occupant transfer to the "B" branch. It runs after all of the
                    ' releasing patient's rows have been handled, and only when _MultiOccup is
                    ' "Y".
                    If _MultiOccup = "Y" Then
                        If _ExistPntsLst.Rows.Count > 0 Then
                            For Each dtRow In _ExistPntsLst.Rows
                                If dtRow("IP_NO").ToString() <> ReleaseBeds.IpNo Then
                                    ocmd.Parameters.Clear()
                                    ' Per-patient next allocation number, independent of the one
                                    ' used for the releasing patient.
                                    sql = "select max(rmn_no)+1 from rmall where IP_NO=?"
                                    addParam(dtRow("IP_NO").ToString())
                                    ocmd.CommandText = sql
                                    Dim _NewstNoAlct As String = ocmd.ExecuteScalar().ToString

                                    ocmd.Parameters.Clear()
                                    sql = " INSERT INTO RMALL( "
                                    sql = sql & " RM_SLNO, IP_NO, BD_CODE,  "
                                    sql = sql & " RMD_OCCUPDATE,"
                                    sql = sql & " RMC_OCCUPTYPE, "
                                    sql = sql & " RMD_RELESEDATE, RMC_RELESETYPE, RMC_OCCUPBY, RMC_RLNO,US_CODE,RMN_NO,RMC_MHCODE,RMC_UPDATEDFROM,RMC_RCCODE,RMC_RTCODE, "
                                    sql = sql & " RMC_MACHINE,RMC_OSUSER,RMC_INSMODULE,BDC_HOUR,BDC_MINHOUR,PK_CODE) VALUES ( "

                                    sql = sql & "? ,"
                                    addParam(ReleaseBeds.Slno)
                                    sql = sql & "?,"
                                    addParam(dtRow("IP_NO"))
                                    sql = sql & "?,"
                                    addParam(dtRow("BD_CODE"))
                                    sql = sql & " to_date('" & _relDate & "','dd/MM/yyyy hh:mi:ss am'), "
                                    sql = sql & "'T', "
                                    sql = sql & "'', "
                                    sql = sql & "'', "
                                    sql = sql & "?, "
                                    addParam(dtRow("RMC_OCCUPBY"))
                                    sql = sql & "'', "
                                    sql = sql & "?, "
                                    addParam(ReleaseBeds.UserCode)
                                    sql = sql & "'" & _NewstNoAlct & "',?,'A',?,?,"
                                    addParam(ReleaseBeds.MultiHospitalCode)
                                    addParam(dtRow("RMC_RCCODE"))
                                    addParam(dtRow("RMC_RTCODE"))
                                    sql = sql & " ?,?,?,'N','0',"
                                    addParam(Ac.GetClientIPAddress)
                                    addParam(Environment.UserName)
                                    addParam(ReleaseBeds.INSMODULE)

                                    If Not IsDBNull(dtRow("PK_CODE")) Then
                                        sql = sql & " ?)"
                                        addParam(dtRow("PK_CODE"))
                                    Else
                                        sql = sql & " '') "
                                    End If


                                    ocmd.CommandText = sql
                                    i = ocmd.ExecuteNonQuery()

                                    ' Closes the co-occupant's old row with type 'T' and links it
                                    ' to ReleaseBeds.Slno. It is matched by that row's own
                                    ' RM_SLNO, patient, occupant kind and the request's hospital
                                    ' code.
                                    ocmd.Parameters.Clear()
                                    sql = "UPDATE RMALL "
                                    sql = sql & " SET RMD_RELESEDATE=to_date('" & _relDate & "','dd/MM/yyyy hh:mi:ss am'),RMC_RELESETYPE='T',RMC_RLNO=?,"
                                    addParam(ReleaseBeds.Slno)
                                    sql = sql & " RMC_UPDATEDFROM='R',"
                                    sql = sql & " RMC_MACHINE=?,RMC_OSUSER=?,RMC_UPDMODULE=?"
                                    addParam(Ac.GetClientIPAddress)
                                    addParam(Environment.UserName)
                                    addParam(ReleaseBeds.UPDMODULE)
                                    sql = sql & "  WHERE RM_SLNO=? AND IP_NO=? AND RMC_OCCUPBY=? AND RMC_MHCODE=?"
                                    addParam(dtRow("RM_SLNO"))
                                    addParam(dtRow("IP_NO"))
                                    addParam(dtRow("RMC_OCCUPBY"))
                                    addParam(ReleaseBeds.MultiHospitalCode)

                                    ocmd.CommandText = sql
                                    ocmd.ExecuteNonQuery()

                                End If

                            Next
                        End If
                    End If

                ' For any other type, only the allocation-number query has run and no row has been
                ' changed. The method returns without committing, and the Finally block disposes
                ' the command and connection.
                Case Else
                    Return False
            End Select

            ' This only clears the local parameter variable, just before the commit.
            ReleaseBeds = Nothing
            ' Commit makes every update and insert above permanent together. The connection is
            ' then closed before True is returned.
            oTx.Commit()
            ocnx.Close()
            Return True
        Catch ex As Exception
            ' oTx is still Nothing when opening the connection or beginning the transaction
            ' failed. In that case there is nothing to roll back.
            If oTx IsNot Nothing Then
                If oTx IsNot Nothing Then oTx.Rollback()
            End If
            ' The log entry records the class and method names, the exception message and the
            ' current request's raw URL. It therefore relies on running inside a web request with
            ' HttpContext.Current set.
            Ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally

            ' Runs on every path, including the early return for an unknown type and after an
            ' exception, releasing the command and connection.
            ocmd.Dispose()
            ocnx.Dispose()


        End Try

    End Function


End Class
