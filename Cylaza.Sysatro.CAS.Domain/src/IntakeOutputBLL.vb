' Prepares intake and output chart entries before they reach IntakeOutputDAL, and passes every
' other call on unchanged. The insert and update paths first total the intake and output fields on
' the DTO. They then work out which chart day each item belongs to, using a 06:00 AM boundary.
' Finally they reject items timed after 06:00 AM on the day that follows the chart date. Dates are
' built as text in dd/MM/yyyy hh:mm tt with the invariant culture and parsed back through
' ClassDbFunctions.ConvertToDate. No state is kept between calls, because each method creates its
' own DAL and helper objects.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Globalization
Imports System.Web.HttpContext

Public Class IntakeOutputBLL
    ''' <summary>
    ''' All six filters default to empty strings and are forwarded in the same order, so what an
    ''' empty filter means is decided by IntakeOutputDAL.
    ''' </summary>
    Public Function GetInOutItem(Optional ByVal sWord As String = "", Optional ByVal InOuttype As String = "", Optional ByVal FillField As String = "", Optional ByVal InOutKey As String = "", Optional ByVal IT_NO As String = "", Optional ByVal sInfusion As String = "") As DataTable
        Dim objIntakeOutput As New IntakeOutputDAL
        Return objIntakeOutput.GetInOutItem(sWord, InOuttype, FillField, InOutKey, IT_NO, sInfusion)
    End Function
    Public Function GetInOutParam(ByVal InOutKey As String) As DataTable
        Dim objInOutparam As New IntakeOutputDAL
        Return objInOutparam.GetInOutParam(InOutKey)
    End Function
    ''' <summary>
    ''' Takes the chart day from the current clock rather than from each item's time, and builds the
    ''' time limit from the INDATE the caller supplied.
    ''' </summary>
    Public Function InsertIntakeOutputEntry(ByVal _IntakeOutputDto As IntakeOutputDto) As Boolean
        Dim objIntakeOutput As New IntakeOutputDAL
        Dim objclgdb As New ClassDbFunctions

        ' Unlike InsertInOutputEntry and UpdateIntakeOutputEntry, these totals leave out
        ' INBLADDER_SUM, nIntakeNGTSUM and OUTBLADDER_SUM.
        _IntakeOutputDto.INTAKE_SUM = _IntakeOutputDto.ORA_SUM + _IntakeOutputDto.PAR_SUM + _IntakeOutputDto.OTH_SUM
        _IntakeOutputDto.OUTPUT_SUM = _IntakeOutputDto.NGT_SUM + _IntakeOutputDto.DRAIN_SUM + _IntakeOutputDto.URI_SUM + _IntakeOutputDto.OTHOP_SUM


        'Checking Date and Time while Adding New Entry
        Dim _MaxDateString As String
        Dim _CheckDate As Date

        Dim _fullString As String

        ' Computed once, before the loop overwrites INDATE, so the limit follows the caller's
        ' INDATE: INDATE on day D gives 06:00 AM on day D+1.
        _MaxDateString = _IntakeOutputDto.INDATE.AddDays(+1).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 06:00 AM"
        objclgdb.ConvertToDate(_MaxDateString, _CheckDate, "dd/MM/yyyy hh:mm tt")

        ' Items are numbered 1, 2, 3 and so on in list order, replacing any INSLNO the caller set.
        Dim _slNo As Integer = 1
        For Each _item As IntakeOuttakeItemsClass In _IntakeOutputDto.InOutItem
            _item.INSLNO = _slNo
            _slNo = _slNo + 1

            ' The clock is formatted to the minute and parsed back, so seconds are dropped before
            ' it is compared with the 06:00 AM bounds.
            _fullString = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture)
            Dim _EntryDateString As String

            _EntryDateString = DateTime.Now.AddDays(+1).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 06:00 AM"

            Dim _EveningDateString As String

            _EveningDateString = DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 06:00 AM"
            Dim _MaxEntryDateTime As Date, _PostNoonDateTime As Date
            Dim _LocalDatetime As Date

            ' _PostNoonDateTime becomes today at 06:00 AM and _MaxEntryDateTime tomorrow at 06:00
            ' AM, so the window spans one 06:00-to-06:00 chart day.
            objclgdb.ConvertToDate(_EntryDateString, _MaxEntryDateTime, "dd/MM/yyyy hh:mm tt")
            objclgdb.ConvertToDate(_EveningDateString, _PostNoonDateTime, "dd/MM/yyyy hh:mm tt")


            objclgdb.ConvertToDate(_fullString, _LocalDatetime, "dd/MM/yyyy hh:mm tt")

            ' A save made from 06:00 AM onward belongs to today, and an earlier one belongs to
            ' yesterday. For example, saving at 03:00 on day D sets both IN_ENTRYDT and INDATE to
            ' D-1. The choice depends on the clock and not on the item.
            If (_PostNoonDateTime <= _LocalDatetime) And (_LocalDatetime < _MaxEntryDateTime) Then
                _item.IN_ENTRYDT = DateTime.Now.Date
                _IntakeOutputDto.INDATE = DateTime.Now.Date
            Else
                _item.IN_ENTRYDT = DateTime.Now.AddDays(-1).Date
                _IntakeOutputDto.INDATE = DateTime.Now.AddDays(-1).Date
            End If
            ' The test uses >=, so an item timed exactly at the limit is rejected here, while the
            ' other two save methods accept it. Nothing catches the throw in this method, so the
            ' caller receives it with an inner exception reading Validation, and items numbered
            ' before it keep their new INSLNO.
            If _item.INTIME >= _CheckDate Then
                Throw New Exception("Invalid date time selection.Maxium allowed time is " & _MaxDateString, New Exception("Validation"))
            End If
        Next

        ' Both insert paths save through the same DAL method; only the preparation before it
        ' differs.
        Return objIntakeOutput.InsertIntakeOutputEntry(_IntakeOutputDto)
    End Function
    ''' <summary>
    ''' Derives the chart day from each item's own INTIME instead of the clock, and turns every
    ''' failure into a logged False result.
    ''' </summary>
    Public Function InsertInOutputEntry(ByVal _IntakeOutputDto As IntakeOutputDto) As Boolean
        'Method For Optimized NGT entry 
        Dim objIntakeOutput As New IntakeOutputDAL
        Dim objclgdb As New ClassDbFunctions
        Dim objSettings As New AppSettings

        Try
            ' These totals add the bladder sums and nIntakeNGTSUM, matching
            ' UpdateIntakeOutputEntry.
            _IntakeOutputDto.INTAKE_SUM = _IntakeOutputDto.ORA_SUM + _IntakeOutputDto.PAR_SUM + _IntakeOutputDto.OTH_SUM _
                                            + _IntakeOutputDto.INBLADDER_SUM + _IntakeOutputDto.nIntakeNGTSUM


            _IntakeOutputDto.OUTPUT_SUM = _IntakeOutputDto.NGT_SUM + _IntakeOutputDto.DRAIN_SUM + _IntakeOutputDto.URI_SUM + _IntakeOutputDto.OTHOP_SUM _
                                            + _IntakeOutputDto.OUTBLADDER_SUM


            'Checking Date and Time while Adding New Entry

            Dim _slNo As Integer = 1
            ' The caller's INDATE, kept before the loop sets INDATE from each item's time.
            Dim _ChartDate As Date = _IntakeOutputDto.INDATE
            For Each _item As IntakeOuttakeItemsClass In _IntakeOutputDto.InOutItem
                _item.INSLNO = _slNo
                _slNo = _slNo + 1

                Dim _EveningDateString As String
                Dim _PostNoonDateString As String

                _EveningDateString = _item.INTIME.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 06:00 AM"
                _PostNoonDateString = _item.INTIME.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 12:00 AM"

                Dim _MaxEntryDateTime As Date, _PostNoonDateTime As Date

                ' These give 06:00 AM and midnight (12:00 AM) on the item's own day.
                objclgdb.ConvertToDate(_EveningDateString, _MaxEntryDateTime, "dd/MM/yyyy hh:mm tt")
                objclgdb.ConvertToDate(_PostNoonDateString, _PostNoonDateTime, "dd/MM/yyyy hh:mm tt")

                ' From 06:00 AM onward an item belongs to its own day, and from midnight up to
                ' 06:00 AM it belongs to the day before. For example, INTIME 04:30 on day D gives
                ' INDATE D-1, while 07:00 on day D gives D. INDATE is a single DTO field, so after
                ' the loop it holds the day derived from the last item.
                If _item.INTIME >= _MaxEntryDateTime Then

                    _item.IN_ENTRYDT = DateTime.Now.Date
                    _IntakeOutputDto.INDATE = _item.INTIME.Date

                ElseIf _item.INTIME >= _PostNoonDateTime And _item.INTIME < _MaxEntryDateTime Then
                    _item.IN_ENTRYDT = DateTime.Now.Date
                    _IntakeOutputDto.INDATE = _item.INTIME.AddDays(-1).Date
                End If

                'Intake entry not allowed to post an entry if the indate is greater maxdate
                Dim _MaxDateString As String, _MaxDate As Date
                ' The limit is 06:00 AM after the caller's INDATE. Because the test is >, exactly
                ' 06:00 is let through.
                _MaxDateString = _ChartDate.AddDays(+1).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 06:00 AM"
                objclgdb.ConvertToDate(_MaxDateString, _MaxDate, "dd/MM/yyyy hh:mm tt")

                If _item.INTIME > _MaxDate Then
                    Throw New Exception("Invalid date time selection.Maxium allowed time is " & _MaxDateString, New Exception("Validation"))
                End If


            Next

            Return objIntakeOutput.InsertIntakeOutputEntry(_IntakeOutputDto)

        Catch ex As Exception
            objSettings.SaveTextToFile("IntakeOutputBLL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Totals the same fields as InsertInOutputEntry but has no Try block, so both the time-limit
    ''' exception and DAL errors reach the caller.
    ''' </summary>
    Public Function UpdateIntakeOutputEntry(ByVal _IntakeOutputDto As IntakeOutputDto) As Boolean
        Dim objIntakeOutput As New IntakeOutputDAL
        Dim objclgdb As New ClassDbFunctions

        'Checking Date and Time while Updating New Entry
        Dim _MaxDate As Date, _MaxDateString As String

        _MaxDateString = _IntakeOutputDto.INDATE.AddDays(+1).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 06:00 AM"
        objclgdb.ConvertToDate(_MaxDateString, _MaxDate, "dd/MM/yyyy hh:mm tt")


        _IntakeOutputDto.INTAKE_SUM = _IntakeOutputDto.ORA_SUM + _IntakeOutputDto.PAR_SUM + _IntakeOutputDto.OTH_SUM _
                                            + _IntakeOutputDto.INBLADDER_SUM + _IntakeOutputDto.nIntakeNGTSUM


        _IntakeOutputDto.OUTPUT_SUM = _IntakeOutputDto.NGT_SUM + _IntakeOutputDto.DRAIN_SUM + _IntakeOutputDto.URI_SUM + _IntakeOutputDto.OTHOP_SUM _
                                         + _IntakeOutputDto.OUTBLADDER_SUM


        ' Unlike the insert methods, this loop leaves INSLNO and INDATE as they are. The cutoff
        ' is taken from the record's INDATE, not from the derived day.
        For Each _item As IntakeOuttakeItemsClass In _IntakeOutputDto.InOutItem

            Dim _EveningDateString As String

            Dim _PostNoonDateString As String
            Dim _EntryDateTime As Date, _PostNoonDateTime As Date

            ' The same 06:00 AM and midnight split as in InsertInOutputEntry is built here, and
            ' both branches stamp IN_ENTRYDT with today's date.
            _EveningDateString = _item.INTIME.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 06:00 AM"

            _PostNoonDateString = _item.INTIME.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 12:00 AM"

            objclgdb.ConvertToDate(_EveningDateString, _EntryDateTime, "dd/MM/yyyy hh:mm tt")
            objclgdb.ConvertToDate(_PostNoonDateString, _PostNoonDateTime, "dd/MM/yyyy hh:mm tt")

            If (_item.INTIME >= _EntryDateTime) Then
                _item.IN_ENTRYDT = DateTime.Now.Date
                _MaxDate = _item.INTIME.Date

            ElseIf (_item.INTIME >= _PostNoonDateTime) And (_item.INTIME < _EntryDateTime) Then


                _MaxDate = _item.INTIME.AddDays(-1).Date
                _item.IN_ENTRYDT = DateTime.Now.Date
            End If

            _MaxDateString = _IntakeOutputDto.INDATE.AddDays(+1).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 06:00 AM"
            objclgdb.ConvertToDate(_MaxDateString, _MaxDate, "dd/MM/yyyy hh:mm tt")

            ' With INDATE on day D the limit is 06:00 AM on D+1, so an INTIME of exactly 06:00
            ' passes and 06:01 throws.
            If _item.INTIME > _MaxDate Then
                Throw New Exception("Invalid date time selection.Maxium allowed time is " & _MaxDateString, New Exception("Validation"))
            End If
        Next
        Return objIntakeOutput.UpdateIntakeOutputEntry(_IntakeOutputDto)
    End Function
    ''' <summary>
    ''' The DTO goes straight to the DAL with no time check or totalling.
    ''' </summary>
    Public Function DeleteIntakeOutputEntry(ByVal _IntakeOutputDto As IntakeOutputDto) As Boolean
        Dim objIntakeOutput As New IntakeOutputDAL
        Return objIntakeOutput.DeleteIntakeOutputEntry(_IntakeOutputDto)
    End Function
    ''' <summary>
    ''' DateCondition defaults to False and is only forwarded; how it affects the summary is decided
    ''' by the DAL.
    ''' </summary>
    Public Function GetInOutSummary(ByVal _intakeOutputDto As IntakeOutputDto, Optional ByVal DateCondition As Boolean = False) As DataTable
        Dim objIntakeOutput As New IntakeOutputDAL
        Return objIntakeOutput.GetInOutSummary(_intakeOutputDto, DateCondition)
    End Function
    Public Function GetInoutEntryDetails(ByVal _intakeOutputDto As IntakeOutputDto, Optional ByVal DisplayAll As Boolean = False) As DataTable
        Dim objIntakeOutput As New IntakeOutputDAL
        Return objIntakeOutput.GetInoutEntryDetails(_intakeOutputDto, DisplayAll)
    End Function
    Public Function GetInTakeOutputMaster(Optional ByVal InOutKey As String = "") As DataTable
        Dim objIntakeOutputMaster As New IntakeOutputDAL
        Return objIntakeOutputMaster.GetInTakeOutputMaster(InOutKey)
    End Function
    ''' <summary>
    ''' Returns whatever DTO the DAL hands back, and nothing is validated or totalled here first.
    ''' </summary>
    Public Function SaveNewInoutEntry(ByVal _IntakeOutputDto As IntakeOutputDto) As IntakeOutputDto
        Dim objIntakeOutput As New IntakeOutputDAL
        Return objIntakeOutput.SaveNewInoutEntry(_IntakeOutputDto)
    End Function
    Public Function GetPreviousEntryForPatient(ByVal ipNo As String, Optional ByVal Slno As String = "", Optional ByVal UserCode As String = "", Optional ByVal _TodaysEntry As Boolean = False) As DataTable
        Dim objIntakeOutput As New IntakeOutputDAL
        Return objIntakeOutput.GetPreviousEntryForPatient(ipNo, Slno, UserCode, _TodaysEntry)
    End Function
    Public Function GetSumDataForIntakeOutput(ByVal IpNo As String) As DataTable
        Dim objIntakeOutput As New IntakeOutputDAL
        Return objIntakeOutput.GetSumDataForIntakeOutput(IpNo)
    End Function
    ''' <summary>
    ''' Forwards to the DAL's differently named GetTotalInfusionTransfusionQty and returns its Long
    ''' total as is.
    ''' </summary>
    Public Function GetTotalInfusionTransQty(ByVal IPNo As String, ByVal mintime As Date, ByVal MaxTime As Date, Optional ByVal DisplayAll As Boolean = False) As Long
        Dim objInfusion As New IntakeOutputDAL
        Return objInfusion.GetTotalInfusionTransfusionQty(IPNo, mintime, MaxTime, DisplayAll)
    End Function
    Public Function GetInfutionforIntake(ByVal _minDate As Date, ByVal _maxDate As Date, ByVal IPNO As String, Optional ByVal Slno As String = "") As DataTable
        Dim objIntakeOutput As New IntakeOutputDAL
        Return objIntakeOutput.GetInfutionforIntake(_minDate, _maxDate, IPNO, Slno)
    End Function
    Public Function GetIntakeDrainageSum(ByVal IPNO As String, ByVal INDATE As DateTime) As DataTable
        Dim objIntakeOutput As New IntakeOutputDAL
        Return objIntakeOutput.GetIntakeDrainageSum(IPNO, INDATE)
    End Function
End Class
