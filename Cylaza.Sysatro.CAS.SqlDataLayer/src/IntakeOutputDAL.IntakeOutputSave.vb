' Saves a patient's intake and output chart: one INOUTSUM row of totals per chart, with
' INTAKEOUTTAKE lines beneath it sharing its SLNO. InsertIntakeOutputEntry finds or creates the
' day's row and adds to its totals. UpdateIntakeOutputEntry overwrites the totals and updates or
' adds lines. Both hand their single command to the shared helpers, which rely on positional OLE
' DB "?" parameters, so each helper clears the list and adds values in exactly the order the SQL
' text expects. An exception rolls the whole entry back, and the public methods return False.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class IntakeOutputDAL

    ''' <summary>
    ''' Adds the entries of _IntakeOutputDto to the patient's chart for INDATE in one transaction:
    ''' the day's INOUTSUM row is found by IPNO and INDATE (or created with a serial from
    ''' inottake_req_slno), the entry's totals are added to it, and each item becomes one
    ''' INTAKEOUTTAKE line under its SLNO, numbered on from the highest INSLNO there.
    ''' </summary>
    Public Function InsertIntakeOutputEntry(ByVal _IntakeOutputDto As IntakeOutputDto) As Boolean
        Dim _AppSettings As New AppSettings
        ' Starts as Nothing so the Catch can tell whether a transaction exists; a failed Open
        ' leaves it Nothing and no Rollback is tried.
        Dim Trans As OleDbTransaction = Nothing
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim Sql As String
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Trans = con.BeginTransaction()
            cmd.Transaction = Trans
            With _IntakeOutputDto
                ' INDATE is sent as dd/MM/yyyy text and converted by to_date, so it compares as
                ' that day at midnight, the same way the INOUTSUM insert below writes it.
                Sql = "SELECT SLNO FROM INOUTSUM WHERE IPNO=? AND INDATE=to_date(?,'dd/MM/yyyy')"
                cmd.CommandText = Sql
                cmd.Parameters.AddWithValue("?", .IPNO & "")
                cmd.Parameters.AddWithValue("?", .INDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                ' No matching row makes ExecuteScalar return Nothing, and & "" turns that into an
                ' empty string, which selects the insert branch. The found or new serial is kept
                ' in the DTO, so the lines and the caller use it.
                .SLNO = cmd.ExecuteScalar() & ""
                ' With positional parameters, old values left in the list would fill the next
                ' statement's first question marks.
                cmd.Parameters.Clear()
                If .SLNO = "" Then
                    ' The value returned by inottake_req_slno for the current year and the
                    ' session's HOCODE becomes the new chart's SLNO; a missing HOCODE entry is
                    ' passed as ''.
                    Sql = "SELECT inottake_req_slno(?,?) FROM DUAL"
                    cmd.CommandText = Sql
                    cmd.Parameters.AddWithValue("?", Date.Now.Year.ToString())
                    cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HOCODE") & "")
                    .SLNO = cmd.ExecuteScalar() & ""
                    cmd.Parameters.Clear()
                    ' The column list ends with SLNO, IPNO and INDATE so that this insert and the
                    ' update below take the same parameters in the same order: thirteen totals,
                    ' weight, SLNO, IPNO, then INDATE.
                    Sql = "INSERT INTO INOUTSUM ( ORA_SUM, PAR_SUM, OTH_SUM, NGT_SUM, DRAIN_SUM, URI_SUM, OTHOP_SUM, ISN_BLADDER, ISN_GILOSERYANTUBE, ISN_GILOSEOTHER, INTAKE_SUM, OUTPUT_SUM, BALANCE, WEIGHT, SLNO, IPNO, INDATE ) "
                    Sql += "VALUES ( ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, to_date(?,'dd/MM/yyyy') )"
                Else
                    ' Adds the entry to the day's totals, with NVL counting a NULL total as 0: a
                    ' stored ORA_SUM of 200 and an entry of 150 leave 350. WEIGHT changes only
                    ' when a weight is sent.
                    Sql = "UPDATE INOUTSUM SET ORA_SUM=NVL(ORA_SUM,0)+?, PAR_SUM=NVL(PAR_SUM,0)+?, OTH_SUM=NVL(OTH_SUM,0)+?, NGT_SUM=NVL(NGT_SUM,0)+?, DRAIN_SUM=NVL(DRAIN_SUM,0)+?, "
                    Sql += "URI_SUM=NVL(URI_SUM,0)+?, OTHOP_SUM=NVL(OTHOP_SUM,0)+?, ISN_BLADDER=NVL(ISN_BLADDER,0)+?, ISN_GILOSERYANTUBE=NVL(ISN_GILOSERYANTUBE,0)+?, ISN_GILOSEOTHER=NVL(ISN_GILOSEOTHER,0)+?, "
                    Sql += "INTAKE_SUM=NVL(INTAKE_SUM,0)+?, OUTPUT_SUM=NVL(OUTPUT_SUM,0)+?, BALANCE=NVL(BALANCE,0)+?, WEIGHT=NVL(?,WEIGHT) "
                    Sql += "WHERE SLNO=? AND IPNO=? AND INDATE=to_date(?,'dd/MM/yyyy')"
                End If
                cmd.CommandText = Sql
                AddSumParameters(cmd, _IntakeOutputDto)
                ' INDATE is the last parameter of both statements, after those AddSumParameters
                ' adds.
                cmd.Parameters.AddWithValue("?", .INDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                cmd.ExecuteNonQuery()

                ' Each line reuses the same command and transaction; the helper clears the
                ' parameters set above.
                For Each _item As IntakeOuttakeItemsClass In .InOutItem
                    InsertIntakeOuttakeLine(cmd, _IntakeOutputDto, _item)
                Next
            End With
            ' Committed only after the totals and every line are written, so one failing line
            ' discards the whole entry.
            Trans.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If Trans IsNot Nothing Then Trans.Rollback()
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites chart SLNO of the patient: its INOUTSUM totals are set to the ones given, an item
    ''' with an INSLNO updates that INTAKEOUTTAKE line (its IN_CANCEL included) and an item without
    ''' one is added as a new line. All in one transaction.
    ''' </summary>
    Public Function UpdateIntakeOutputEntry(ByVal _IntakeOutputDto As IntakeOutputDto) As Boolean
        Dim _AppSettings As New AppSettings
        Dim Trans As OleDbTransaction = Nothing
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim Sql As String
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Trans = con.BeginTransaction()
            cmd.Transaction = Trans
            With _IntakeOutputDto
                ' Overwrites the totals instead of adding to them, matching on SLNO and IPNO only.
                ' The parameters from AddSumParameters already end with those two, so no date
                ' follows.
                Sql = "UPDATE INOUTSUM SET ORA_SUM=?, PAR_SUM=?, OTH_SUM=?, NGT_SUM=?, DRAIN_SUM=?, URI_SUM=?, OTHOP_SUM=?, ISN_BLADDER=?, ISN_GILOSERYANTUBE=?, ISN_GILOSEOTHER=?, "
                Sql += "INTAKE_SUM=?, OUTPUT_SUM=?, BALANCE=?, WEIGHT=NVL(?,WEIGHT) WHERE SLNO=? AND IPNO=?"
                cmd.CommandText = Sql
                AddSumParameters(cmd, _IntakeOutputDto)
                cmd.ExecuteNonQuery()

                For Each _item As IntakeOuttakeItemsClass In .InOutItem
                    ' A Nothing or blank INSLNO marks a new line, which the insert helper numbers
                    ' and fills in.
                    If (_item.INSLNO & "").Trim = "" Then
                        InsertIntakeOuttakeLine(cmd, _IntakeOutputDto, _item)
                    Else
                        ' Updates the line in place, so IPNO, INDATE and IN_ENTRYDT keep their
                        ' first values. Oracle treats an empty IN_CANCEL as NULL, so NVL writes
                        ' 'N' for it.
                        Sql = "UPDATE INTAKEOUTTAKE SET INTIME=to_date(?,'dd/MM/yyyy hh24:mi:ss'), ITEM_OR=?, VALUE_ORA=?, ITEM_PAR=?, VALUE_PAR=?, ITEM_OTH=?, VALUE_OTH=?, "
                        Sql += "OUT_URINE=?, OUT_DRAIN1=?, OUT_DRAIN2=?, OUT_DRAIN3=?, OUT_DRAIN4=?, OUT_NGT=?, OUT_OTHITEM=?, OUT_OTHVALUE=?, "
                        Sql += "ION_NGT=?, ITN_SLNO=?, IOC_INBLADDERITEM=?, ION_BLADDER=?, IOC_OUTBLADDERITEM=?, ION_OUTBLADDERVAL=?, ION_INTAKENGT=?, "
                        Sql += "ION_GILOSERYANTUBE=?, IOC_GILOSEOTHERITCODE=?, ION_GILOSEOTHER=?, IOC_GILOSESTOOL=?, ION_DRAIN=?, IOC_REMARKS=?, "
                        Sql += "IN_CANCEL=NVL(?,'N'), US_CODE=? WHERE SLNO=? AND INSLNO=?"
                        cmd.CommandText = Sql
                        ' The 28 line values fill the SET list through IOC_REMARKS; the cancel
                        ' flag, user, SLNO and INSLNO then follow in the order of the text.
                        AddLineParameters(cmd, _item)
                        cmd.Parameters.AddWithValue("?", _item.IN_CANCEL & "")
                        cmd.Parameters.AddWithValue("?", .US_CODE & "")
                        cmd.Parameters.AddWithValue("?", .SLNO & "")
                        cmd.Parameters.AddWithValue("?", _item.INSLNO.Trim)
                        cmd.ExecuteNonQuery()
                    End If
                Next
            End With
            Trans.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If Trans IsNot Nothing Then Trans.Rollback()
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ' Clears the command's parameters and adds, in this order, the chart totals, the weight (a
    ' weight of 0 as NULL, so the stored one stays), SLNO and IPNO.
    Private Shared Sub AddSumParameters(ByVal cmd As OleDbCommand, ByVal _dto As IntakeOutputDto)
        cmd.Parameters.Clear()
        With _dto
            ' The array order is the column order of all three INOUTSUM statements, ORA_SUM
            ' through BALANCE, so a new total has to be added to each statement and to this array
            ' together.
            For Each value As Double In New Double() {.ORA_SUM, .PAR_SUM, .OTH_SUM, .NGT_SUM, .DRAIN_SUM, .URI_SUM, .OTHOP_SUM, .ISN_BLADDER, .ISN_GILOSERYANTUBE, .ISN_GILOSEOTHER, .INTAKE_SUM, .OUTPUT_SUM, .BALANCE}
                cmd.Parameters.AddWithValue("?", value)
            Next
            ' CObj gives both branches the Object type. A weight of 62.5 is written, while 0 or a
            ' negative weight goes as NULL, which NVL(?,WEIGHT) turns into the stored value on
            ' update; the insert stores NULL.
            cmd.Parameters.AddWithValue("?", If(.WEIGHT > 0, CObj(.WEIGHT), DBNull.Value))
            cmd.Parameters.AddWithValue("?", .SLNO & "")
            cmd.Parameters.AddWithValue("?", .IPNO & "")
        End With
    End Sub

    ' Clears the command's parameters and adds the line's time and values, in the column order
    ' of UpdateIntakeOutputEntry and InsertIntakeOuttakeLine.
    Private Shared Sub AddLineParameters(ByVal cmd As OleDbCommand, ByVal _item As IntakeOuttakeItemsClass)
        cmd.Parameters.Clear()
        With _item
            ' The 24-hour HH matches the hh24 mask, so half past two in the afternoon is sent as
            ' 14:30:00, and invariant culture fixes the separators.
            cmd.Parameters.AddWithValue("?", .INTIME.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            cmd.Parameters.AddWithValue("?", .ITEM_OR & "")
            cmd.Parameters.AddWithValue("?", .VALUE_ORA)
            cmd.Parameters.AddWithValue("?", .ITEM_PAR & "")
            cmd.Parameters.AddWithValue("?", .VALUE_PAR)
            cmd.Parameters.AddWithValue("?", .ITEM_OTH & "")
            cmd.Parameters.AddWithValue("?", .VALUE_OTH)
            cmd.Parameters.AddWithValue("?", .OUT_URINE & "")
            cmd.Parameters.AddWithValue("?", .OUT_DRAIN1)
            cmd.Parameters.AddWithValue("?", .OUT_DRAIN2)
            cmd.Parameters.AddWithValue("?", .OUT_DRAIN3)
            cmd.Parameters.AddWithValue("?", .OUT_DRAIN4)
            cmd.Parameters.AddWithValue("?", .OUT_NGT)
            cmd.Parameters.AddWithValue("?", .OUT_OTHITEM & "")
            cmd.Parameters.AddWithValue("?", .OUT_OTHVALUE)
            ' Values pair with columns by position, not name: NGT_OUT goes to ION_NGT,
            ' INFUSION_SLNO to ITN_SLNO, OUT_BLADDER to ION_OUTBLADDERVAL and nIntakeNGT to
            ' ION_INTAKENGT.
            cmd.Parameters.AddWithValue("?", .NGT_OUT)
            cmd.Parameters.AddWithValue("?", .INFUSION_SLNO)
            cmd.Parameters.AddWithValue("?", .ION_BLADDERITEMCODE & "")
            cmd.Parameters.AddWithValue("?", .ION_BLADDER)
            cmd.Parameters.AddWithValue("?", .OUT_BLADDERITEMCODE & "")
            cmd.Parameters.AddWithValue("?", .OUT_BLADDER)
            cmd.Parameters.AddWithValue("?", .nIntakeNGT)
            cmd.Parameters.AddWithValue("?", .ION_GILOSERYANTUBE)
            cmd.Parameters.AddWithValue("?", .IOC_GILOSEOTHERITCODE & "")
            cmd.Parameters.AddWithValue("?", .ION_GILOSEOTHER)
            cmd.Parameters.AddWithValue("?", .IOC_GILOSESTOOL & "")
            cmd.Parameters.AddWithValue("?", .ION_DRAIN)
            cmd.Parameters.AddWithValue("?", .IOC_REMARKS & "")
        End With
    End Sub

    ' Adds one INTAKEOUTTAKE line under the chart's SLNO with the next INSLNO of that chart, puts
    ' that number back in the item, and stamps IN_ENTRYDT with the database clock.
    Private Shared Sub InsertIntakeOuttakeLine(ByVal cmd As OleDbCommand, ByVal _dto As IntakeOutputDto, ByVal _item As IntakeOuttakeItemsClass)
        Dim Sql As String
        cmd.Parameters.Clear()
        cmd.CommandText = "SELECT NVL(MAX(TO_NUMBER(INSLNO)),0)+1 FROM INTAKEOUTTAKE WHERE SLNO=?"
        cmd.Parameters.AddWithValue("?", _dto.SLNO & "")
        ' Written back into the item, so after the save the caller holds the number each new line
        ' received.
        _item.INSLNO = Convert.ToString(cmd.ExecuteScalar())

        Sql = "INSERT INTO INTAKEOUTTAKE ( INTIME, ITEM_OR, VALUE_ORA, ITEM_PAR, VALUE_PAR, ITEM_OTH, VALUE_OTH, "
        Sql += "OUT_URINE, OUT_DRAIN1, OUT_DRAIN2, OUT_DRAIN3, OUT_DRAIN4, OUT_NGT, OUT_OTHITEM, OUT_OTHVALUE, "
        Sql += "ION_NGT, ITN_SLNO, IOC_INBLADDERITEM, ION_BLADDER, IOC_OUTBLADDERITEM, ION_OUTBLADDERVAL, ION_INTAKENGT, "
        Sql += "ION_GILOSERYANTUBE, IOC_GILOSEOTHERITCODE, ION_GILOSEOTHER, IOC_GILOSESTOOL, ION_DRAIN, IOC_REMARKS, "
        ' IN_CANCEL is the literal 'N', so a new line never starts cancelled, and IN_ENTRYDT takes
        ' SYSDATE from the database clock.
        Sql += "IN_CANCEL, US_CODE, SLNO, INSLNO, IPNO, INDATE, IN_ENTRYDT ) "
        Sql += "VALUES ( to_date(?,'dd/MM/yyyy hh24:mi:ss'), ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, "
        Sql += "'N', ?, ?, ?, ?, to_date(?,'dd/MM/yyyy'), SYSDATE )"
        cmd.CommandText = Sql
        AddLineParameters(cmd, _item)
        ' After the 28 line values come US_CODE, SLNO, INSLNO, IPNO and INDATE, in the order of
        ' the column list.
        cmd.Parameters.AddWithValue("?", _dto.US_CODE & "")
        cmd.Parameters.AddWithValue("?", _dto.SLNO & "")
        cmd.Parameters.AddWithValue("?", _item.INSLNO)
        cmd.Parameters.AddWithValue("?", _dto.IPNO & "")
        cmd.Parameters.AddWithValue("?", _dto.INDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
        cmd.ExecuteNonQuery()
    End Sub

End Class
