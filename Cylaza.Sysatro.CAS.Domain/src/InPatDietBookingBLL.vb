' Business layer for inpatient diet bookings. Most methods create a fresh InPatDietBookingDAL on
' each call and return its DataTable, Boolean or String unchanged, so the class keeps no state
' between calls. The added logic sits in the booking path. InsertDietRequest splits a booked date
' range into one DTO per day, sends days that already have bookings through CheckDietEntry to drop
' items already scheduled, and passes the rest to the DAL in one call. ChangeDiet cancels the
' patient's existing schedules for the dates before calling InsertDietRequest, and
' UpdateToDietBookingDetailTab applies the same duplicate filter to edits. Most failures are
' logged through AppSettings.SaveTextToFile and reported as False or Nothing rather than raised.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.Security
Imports System.Globalization
Public Class InPatDietBookingBLL

    Public Function GetDietTypeList(Optional ByVal dietWord As String = "", Optional ByVal CsCode As String = "") As DataTable
        Dim dietBookedDeptMaster As InPatDietBookingDAL = New InPatDietBookingDAL
        Return dietBookedDeptMaster.GetDietTypeList(dietWord, CsCode)
    End Function

    Public Function GetSupplyTimeList(Optional ByVal SupplyWord As String = "", Optional ByVal StrDietCode As String = "", Optional ByVal StrSupplyCode As String = "", Optional ByVal DgCode As String = "") As DataTable
        Dim dietBookedDeptMaster As InPatDietBookingDAL = New InPatDietBookingDAL
        Return dietBookedDeptMaster.GetSupplyTimeList(SupplyWord, StrDietCode, StrSupplyCode, DgCode)
    End Function
    Public Function GetExtraFoodTypeList(Optional ByVal Foodword As String = "", Optional ByVal Fcode As String = "", Optional ByVal dgcode As String = "", Optional ByVal cs_code As String = "") As DataTable
        Dim dietBookedDeptMaster As InPatDietBookingDAL = New InPatDietBookingDAL
        Return dietBookedDeptMaster.GetExtraFoodTypeList(Foodword, Fcode, dgcode, cs_code)
    End Function
    ''' <summary>
    ''' Returns the DAL's result, returns False after logging any unexpected error, and raises
    ''' InPatDietBookingBLLException_DietScheduled when every day in the range is already fully
    ''' booked. The DTO passed in is changed: its DietList ends up refilled with fresh copies of the
    ''' original items.
    ''' </summary>
    Public Function InsertDietRequest(ByVal _dietBookedDto As InPatDietBookingDto, Optional ByVal drcslno As String = "") As Boolean
        Dim dietDAL As New InPatDietBookingDAL
        Dim appSet As New AppSettings
        Dim dtDatesAlready As New DataTable
        Dim lstDietItemsToCheck As New List(Of DietItem)
        Dim lstDietItemsToSendAfterCheck As New List(Of InPatDietBookingDto)
        Try

            ' Fetches the dates that already have bookings for this patient once, up front, so the
            ' per-day loop can decide which days need the item-level check.
            dtDatesAlready = getDietBookedDates(_dietBookedDto)
            Dim startDate As DateTime = _dietBookedDto.BookedDate
            Dim endDate As DateTime = _dietBookedDto.BookedToDate
            ' Counts the days between the two dates, and the loop below runs cnt + 1 times so both
            ' ends are included. For example, the 1st to the 3rd gives cnt 2 and the days 1st, 2nd
            ' and 3rd. Equal dates give cnt 0 and a single pass.
            Dim cnt As Integer = (endDate - startDate).TotalDays
            ' Keeps a copy of every requested item, because CheckDietEntry renumbers
            ' DietBookOrders on the items it keeps and each day must start from the full original
            ' list.
            For Each di As DietItem In _dietBookedDto.DietList
                lstDietItemsToCheck.Add(di.ShallowCopy)
            Next
            For i As Integer = 0 To cnt 'Splitting DietList so that items already booked for this patient on a date are not inserted again.
                Dim _dietBookedDtoNew As New InPatDietBookingDto
                ' Refills the source DTO with fresh item copies on every pass, so no two day DTOs
                ' share item objects and one day's renumbering cannot reach another.
                _dietBookedDto.DietList.Clear()
                For Each di As DietItem In lstDietItemsToCheck
                    _dietBookedDto.DietList.Add(di.ShallowCopy)
                Next
                _dietBookedDtoNew = _dietBookedDto.ShallowCopy()
                ' Gives the day DTO its own list instance, so clearing and replacing it in
                ' CheckDietEntry leaves the source DTO's list alone.
                _dietBookedDtoNew.DietList = New List(Of DietItem)(_dietBookedDto.DietList)
                ' From and To are set to the same day, so every DTO sent to the DAL covers exactly
                ' one date.
                _dietBookedDtoNew.BookedDate = startDate.AddDays(i)
                _dietBookedDtoNew.BookedToDate = startDate.AddDays(i)
                ' Matches the day, converted to text, against the BookedDate column of the
                ' already-booked dates. Days with no match keep the full item list and skip the
                ' database lookup.
                If (dtDatesAlready.Select("BookedDate='" & _dietBookedDtoNew.BookedDate & "'").Count <> 0) Then
                    ' CheckDietEntry returns Nothing when it fails, and reading DietList on that
                    ' throws into the general handler, so the whole request returns False. A day
                    ' whose items are all booked already comes back with an empty list and is left
                    ' out.
                    _dietBookedDtoNew = CheckDietEntry(_dietBookedDtoNew)
                    If _dietBookedDtoNew.DietList.Count > 0 Then
                        lstDietItemsToSendAfterCheck.Add(_dietBookedDtoNew)
                    End If
                Else
                    lstDietItemsToSendAfterCheck.Add(_dietBookedDtoNew)
                End If
            Next
            ' All surviving days go to the DAL in a single call together with drcslno.
            If lstDietItemsToSendAfterCheck.Count > 0 Then
                Return dietDAL.InsertDietRequest(lstDietItemsToSendAfterCheck, drcslno)
            Else
                ' Reached when every day in the range was filtered down to nothing, meaning the
                ' whole request is already scheduled.
                Throw New InPatDietBookingBLLException_DietScheduled
            End If

        Catch ex As InPatDietBookingBLLException_DietScheduled
            Throw New InPatDietBookingBLLException_DietScheduled(ex.Message)

        Catch ex As Exception
            appSet.SaveTextToFile("InPatDietBookingBLL InsertDietRequest:" & ex.Message, Nothing, "", "")
            Return False
        Finally
            Me.Finalize()
        End Try
    End Function
    ''' <summary>
    ''' Filters the DTO's items for its BookedDate against the diets already scheduled for the
    ''' patient on that day. It returns the same DTO holding only the new items, renumbered. An item
    ''' is dropped when an existing row has the same person type and supply time and either the same
    ''' diet code or the same extra-food code. For example, with diet D1 booked at Breakfast, a
    ''' request for D1 at Breakfast is dropped but D1 at Lunch is kept.
    ''' </summary>
    Public Function CheckDietEntry(ByVal _dietBookDto As InPatDietBookingDto) As InPatDietBookingDto
        Dim dtDietDetail As New DataTable
        Dim dietDAL As New InPatDietBookingDAL
        Dim lstDietItems As New List(Of DietItem)
        Try
            ' chkDateDiet is filled with the day as text before the DTO is handed to
            ' GetPatientDietOnDate.
            _dietBookDto.chkDateDiet = _dietBookDto.BookedDate.ToString("dd/MM/yyy", CultureInfo.InvariantCulture)
            dtDietDetail = dietDAL.GetPatientDietOnDate(_dietBookDto) ' gets all the diets scheduled on the given date for the given patient
            For Each di As DietItem In _dietBookDto.DietList ' check each items in _dietBookDto.DietList whether the dtDietDetail already has this selected items, 
                '                                            ' if not then add it to lstDietItems otherwise ignore the item
                If (dtDietDetail.Select("DietPersonType='" & Trim(di.DietBookedToPerson) & "' AND DietCode='" & Trim(di.DietCode) & "' AND SupplyTimeCode='" & Trim(di.SupplyTimeCode) & "'").Count = 0) And _
                    (dtDietDetail.Select("DietPersonType='" & Trim(di.DietBookedToPerson) & "' AND ExtraFoodCode='" & Trim(di.ExtraFoodCode) & "' AND SupplyTimeCode='" & Trim(di.SupplyTimeCode) & "'").Count = 0) Then
                    lstDietItems.Add(di)
                End If
            Next
            If lstDietItems.Count > 0 Then
                _dietBookDto.DietList.Clear() ' makes new _dietBookDto.DietList with the unique items in lstDietItems only
                ' Kept items get DietBookOrders 1, 2, 3 and so on in list order, which closes the
                ' gaps left by dropped items. For example, of three requested items with the
                ' second dropped, the first and third become 1 and 2.
                Dim TstInt1 As Integer = 1
                For Each di As DietItem In lstDietItems
                    di.DietBookOrders = TstInt1
                    TstInt1 = TstInt1 + 1
                Next
                _dietBookDto.DietList = lstDietItems
            Else
                ' An empty list tells InsertDietRequest that nothing remains to book on this day.
                _dietBookDto.DietList.Clear() ' makes new _dietBookDto.DietList shuld have no items 
            End If
            Return _dietBookDto

        Catch ex As Exception
            ' On error the failure is logged and Nothing is returned instead of a DTO, so callers
            ' must allow for a missing result.
            Dim appSet As New AppSettings
            appSet.SaveTextToFile("InPatDietBookingBLL CheckDietEntry:" & ex.Message, Nothing, "", "")
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Uses the same duplicate test as CheckDietEntry, but only on items selected by the condition
    ''' below, and does no renumbering. The filtered list replaces the caller's DietList before the
    ''' DAL update runs.
    ''' </summary>
    Public Function UpdateToDietBookingDetailTab(ByVal _dietBookDto As InPatDietBookingDto) As Boolean
        Dim dietDAL As New InPatDietBookingDAL
        Dim dtDietDetail As New DataTable
        Dim lstDietItemsNew As New List(Of DietItem)

        Try
            _dietBookDto.chkDateDiet = _dietBookDto.BookedDate.ToString("dd/MM/yyy", CultureInfo.InvariantCulture)
            dtDietDetail = dietDAL.GetPatientDietOnDate(_dietBookDto) ' gets all the diets scheduled on the given date for the given patient
            For Each di As DietItem In _dietBookDto.DietList ' check each items in _dietBookDto.DietList whether the dtDietDetail already has this selected items, 
                '                                            ' if not then add it to lstDietItems otherwise ignore the item

                'All normal item will not have DietBookOrders and ListDbSlno attribute and Sqlstate will be "I" at all times, so we can eliminate the sure Items
                'by checking whether any item has any value in DietBookOrders and ListDbSlno attribute and Sqlstate is not "I".
                '
                If ((di.DietBookOrders.Length = 0) And (di.ListDbSlno.Length = 0) And (di.ListDbState <> "I")) Then
                    ' Now check whether this items is already in the DataBase
                    If (dtDietDetail.Select("DietPersonType='" & Trim(di.DietBookedToPerson) & "' AND DietCode='" & Trim(di.DietCode) & "' AND SupplyTimeCode='" & Trim(di.SupplyTimeCode) & "'").Count = 0) And _
                        (dtDietDetail.Select("DietPersonType='" & Trim(di.DietBookedToPerson) & "' AND ExtraFoodCode='" & Trim(di.ExtraFoodCode) & "' AND SupplyTimeCode='" & Trim(di.SupplyTimeCode) & "'").Count = 0) Then
                        ' Copies are stored, so the list handed to the DAL holds objects separate
                        ' from the caller's original items.
                        lstDietItemsNew.Add(di.ShallowCopy())
                    End If

                Else
                    lstDietItemsNew.Add(di.ShallowCopy())
                End If
            Next

            ' The caller's DTO keeps this filtered list after the call returns.
            _dietBookDto.DietList = lstDietItemsNew
            Return dietDAL.UpdateToDietBookingDetailTab(_dietBookDto)

        Catch ex As Exception
            ' Errors here are not logged; the caller only receives False.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the DAL's table of already-booked dates, whose BookedDate column InsertDietRequest
    ''' matches each day against.
    ''' </summary>
    Public Function getDietBookedDates(ByVal _dietBookDto As InPatDietBookingDto) As DataTable
        Dim dietDAL As New InPatDietBookingDAL
        Return dietDAL.getDietBookedDates(_dietBookDto)
    End Function
    Public Function getDietBookedSummary(ByVal _dietBookDto As InPatDietBookingDto, Optional ByVal personType As String = "") As DataTable
        Dim dietDAL As New InPatDietBookingDAL
        Return dietDAL.getDietBookedSummary(_dietBookDto, personType)
    End Function

    Public Function GetEditUsers(ByVal _dietBookDto As InPatDietBookingDto) As DataTable
        Dim dietDAL As New InPatDietBookingDAL
        Return dietDAL.GetEditUsers(_dietBookDto)
    End Function
    Public Function GetSupplyRank(ByVal slnos As String) As DataTable
        Dim addPatientDto As InPatDietBookingDAL = New InPatDietBookingDAL
        Return addPatientDto.GetSupplyRank(slnos)
    End Function
    ''' <summary>
    ''' The "A" defaults for list type and billing status are passed on as given; their meaning is
    ''' left to the DAL.
    ''' </summary>
    Public Function getPatientDayDietList(ByVal _dietBookDto As InPatDietBookingDto, Optional ByVal DietListType As String = "A", Optional ByVal Billed As String = "A", Optional ByVal CallFrom As String = "") As DataTable
        Dim dietDAL As New InPatDietBookingDAL
        Return dietDAL.getPatientDayDietList(_dietBookDto, DietListType, Billed, CallFrom)

    End Function

    Public Function getDietPendingList(Optional ByVal PatientNo As String = "", Optional ByVal IpNo As String = "") As DataTable
        Dim _dietBookDAL As New InPatDietBookingDAL
        Return _dietBookDAL.getDietPendingList(PatientNo, IpNo)
    End Function

    ''' <summary>
    ''' Sends the edited pending items to the DAL's UpdateDietRequest, logging and returning False
    ''' on any error.
    ''' </summary>
    Public Function UpdateDietPendingList(ByVal lstPatientDiet As List(Of DietItem)) As Boolean
        Dim dietDAL As New InPatDietBookingDAL
        Dim appSet As New AppSettings
        Dim dtDatesAlready As New DataTable
        Dim lstDietItemsToCheck As New List(Of DietItem)
        Try
            Return dietDAL.UpdateDietRequest(lstPatientDiet)
        Catch ex As Exception
            appSet.SaveTextToFile("InPatDietBookingBLL InsertDietRequest:" & ex.Message, Nothing, "", "")
            Return False
        End Try
    End Function
    Public Function GetPresetDailyDietList() As DataTable
        Dim _FoodType As InPatDietBookingDAL = New InPatDietBookingDAL
        Return _FoodType.GetPresetDailyDietList()
    End Function
    Public Function GetPresetDailyDietDetails(ByVal DailyDietCode As String) As DataTable
        Dim _FoodType As InPatDietBookingDAL = New InPatDietBookingDAL
        Return _FoodType.GetPresetDailyDietDetails(DailyDietCode)
    End Function
    ''' <summary>
    ''' Replaces a patient's diet for the DTO's dates. When NpoRestart is "Y", the request is
    ''' inserted straight away. Otherwise the schedules found for those dates are cancelled first,
    ''' and the insert runs only after the cancel succeeds. It returns False after logging when
    ''' nothing is scheduled, when the cancel fails, or when anything else throws. That includes the
    ''' already-scheduled exception from InsertDietRequest, which this handler catches like any
    ''' other.
    ''' </summary>
    Public Function ChangeDiet(ByVal _dietBookedDto As InPatDietBookingDto) As Boolean

        Dim dtDietToChange As New DataTable
        Dim genFunction As New ClassDbFunctions
        Dim dietDAL As New InPatDietBookingDAL
        Dim lstDietToStop As List(Of InPatDietBookingDto)
        Try
            If _dietBookedDto.NpoRestart = "Y" Then
                Return InsertDietRequest(_dietBookedDto)
            Else
                dtDietToChange = dietDAL.GetDietSummaryOfPatientByDates(_dietBookedDto)

                If dtDietToChange.Rows.Count > 0 Then
                    lstDietToStop = New List(Of InPatDietBookingDto)
                    For i As Integer = 0 To dtDietToChange.Rows.Count - 1
                        Dim du As New InPatDietBookingDto
                        Dim stopFromdate, stopTodate As DateTime
                        ' Each summary row becomes one cancel DTO carrying the patient number, the
                        ' booking serial and its From/To range. The row's text dates are read with
                        ' the dd/MM/yyyy pattern.
                        du.PatientNo = dtDietToChange.Rows(i).Item("PatNo").ToString.Trim
                        du.DietBookSlNo = dtDietToChange.Rows(i).Item("DietSlno").ToString.Trim
                        genFunction.ConvertToDate(CStr(dtDietToChange.Rows(i).Item("BookedFromDate")), stopFromdate, "dd/MM/yyyy")
                        genFunction.ConvertToDate(CStr(dtDietToChange.Rows(i).Item("BookedToDate")), stopTodate, "dd/MM/yyyy")
                        du.BookedDate = stopFromdate
                        du.BookedToDate = stopTodate
                        lstDietToStop.Add(du)
                    Next
                    ' All rows are cancelled in one DAL call, and the new request is inserted only
                    ' if that call succeeds.
                    If dietDAL.CancelToDietBooked(lstDietToStop) Then
                        Return InsertDietRequest(_dietBookedDto)
                    Else
                        Throw New Exception("Error While Canceling Previous Schedual")
                    End If
                Else
                    Throw New Exception("There are no Scheduled Dates to Change")
                End If
            End If

        Catch ex As Exception
            Dim appset As New AppSettings
            appset.SaveTextToFile("InPatDietBookingBLL ChangeDiet:" & ex.Message, Nothing, "", "")
            Return False
        End Try

    End Function

    Public Function CancelToDietBooked(ByVal _dietBookedDtoList As List(Of InPatDietBookingDto)) As Boolean
        Dim dietDAL As New InPatDietBookingDAL
        Return dietDAL.CancelToDietBooked(_dietBookedDtoList)
    End Function
    ''' <summary>
    ''' Any optional date that is left out arrives as DateTime's default (minimum) value. The DAL's
    ''' result string is returned as is.
    ''' </summary>
    Public Function StopDietBooked(ByVal _DietStoppedlst As List(Of InPatDietBookingDto), ByVal ip_NO As String, _
                                          Optional ByVal stopDate As DateTime = Nothing, Optional ByVal stopFromDate As DateTime = Nothing, Optional ByVal stopToDate As DateTime = Nothing, _
                                          Optional ByVal drcslno As String = "") As String

        Dim dietDAL As New InPatDietBookingDAL
        Return dietDAL.StopDietBooked(_DietStoppedlst, ip_NO, stopDate, stopFromDate, stopToDate, drcslno)
    End Function


    Public Function GetSpecialDietStatus(ByVal _Ipno As String) As DataTable
        Dim dietDAL As New InPatDietBookingDAL
        Return dietDAL.GetSpecialDietStatus(_Ipno)
    End Function

    ''' <summary>
    ''' Passes the NPO record and the optional bystander flag to the DAL and returns its success
    ''' flag.
    ''' </summary>
    Public Function SaveNpo(ByVal _NPODto As NPODto, Optional ByVal saveBystanderDietNPO As String = "") As Boolean
        Dim dietDAL As New InPatDietBookingDAL
        Return dietDAL.SaveNpo(_NPODto, saveBystanderDietNPO)
    End Function

    Public Function SaveRestart(ByVal _NPODto As NPODto) As Boolean
        Dim dietDAL As New InPatDietBookingDAL
        Return dietDAL.SaveRestart(_NPODto)
    End Function

    Public Function LoadNpoDetails(ByVal ptno As String, ByVal ipno As String, ByVal IpOp As String) As DataTable
        Dim dietDAL As New InPatDietBookingDAL
        Return dietDAL.LoadNpoDetails(ptno, ipno, IpOp)
    End Function

    Public Function LoadDietStopDetails(ByVal ptno As String, ByVal ipno As String, ByVal IpOp As String) As DataTable
        Dim dietDAL As New InPatDietBookingDAL
        Return dietDAL.LoadDietStopDetails(ptno, ipno, IpOp)
    End Function

    Public Function LoadDTDoctorDetails(ByVal ipno As String) As DataTable
        Dim dietDAL As New InPatDietBookingDAL
        Return dietDAL.LoadDTDoctorDetails(ipno)
    End Function

    Public Function LoadDietAdmissionDetails(ByVal ptno As String) As DataTable
        Dim dietDAL As New InPatDietBookingDAL
        Return dietDAL.LoadDietAdmissionDetails(ptno)
    End Function

    ''' <summary>
    ''' Returns the DAL's bill count for the patient and booking serial.
    ''' </summary>
    Public Function GetDietBillcount(ByVal ptno As String, ByVal dbslno As String) As Integer
        Dim dietDAL As New InPatDietBookingDAL
        Return dietDAL.GetDietBillcount(ptno, dbslno)
    End Function
    Public Function GetDietGroupList(Optional ByVal dietWord As String = "") As DataTable
        Dim dietBookedDeptMaster As InPatDietBookingDAL = New InPatDietBookingDAL
        Return dietBookedDeptMaster.GetDietGroupList(dietWord)
    End Function
    Public Function LoadDietGroupList(ByVal _dietBookDto As InPatDietBookingDto, Optional ByVal DietListType As String = "A", Optional ByVal Billed As String = "A", Optional ByVal CallFrom As String = "") As DataTable
        Dim dietDAL As New InPatDietBookingDAL
        Return dietDAL.LoadDietGroupList(_dietBookDto, DietListType, Billed, CallFrom)
    End Function
    Public Function GetDietGroupCombList(Optional ByVal StrDietDesc As String = "", Optional ByVal StrDgCode As String = "", Optional ByVal CsCode As String = "") As DataTable
        Dim dietBookedDeptMaster As InPatDietBookingDAL = New InPatDietBookingDAL
        Return dietBookedDeptMaster.GetDietGroupCombList(StrDietDesc, StrDgCode, CsCode)
    End Function
    Public Function LoadDietmasterDetails(ByVal _dietBookdto As InPatDietBookingDto) As DataTable
        Dim _dietBookDAL As New InPatDietBookingDAL
        Return _dietBookDAL.GetDietBookMasterDetails(_dietBookdto)
    End Function
    Public Function LoadDietDetails(ByVal DbSlno As String) As DataTable
        Dim _dietBookDAL As New InPatDietBookingDAL
        Return _dietBookDAL.GetDietBookDetails(DbSlno)

    End Function
    Public Function GetchangeDietdeatils(ByVal _dietBookDto As InPatDietBookingDto) As Boolean
        Dim _dietBookDAL As New InPatDietBookingDAL
        Return _dietBookDAL.getChangeDiet(_dietBookDto)
    End Function
    Public Function GetDietSlno(ByVal InPatNo As String, ByVal Dietdate As Date) As String

        Dim _dietBookDAL As New InPatDietBookingDAL
        Return _dietBookDAL.GetDietSlno(InPatNo, Dietdate)

    End Function
    ''' <summary>
    ''' Every filter defaults to an empty string and goes unchanged to the DAL, whose existence
    ''' check is the result.
    ''' </summary>
    Public Function Getdietexist(Optional ByVal dtcode As String = "", Optional ByVal extcode As String = "", Optional ByVal supcode As String = "", Optional ByVal dgcode As String = "", Optional ByVal ipno As String = "") As Boolean

        Dim _dietBookDAL As New InPatDietBookingDAL
        Return _dietBookDAL.Getdietexist(dtcode, extcode, supcode, dgcode, ipno)

    End Function
End Class
