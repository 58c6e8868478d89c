' Business-layer facade over InPatientDAL for in-patient lists, assessments, beds, discharge,
' doctor transfer, procedures, results and visit data. Each method creates its own InPatientDAL,
' so no state is kept between calls, and most methods forward their arguments unchanged and return
' the DAL's DataTable, String or Boolean. The bed methods add steps of their own.
' SaveBedAllocation runs the IP-number duplication check, draws a serial number, and rejects
' back-dated or repeated beds before choosing a bystander or patient save. SaveBedRelease walks a
' list of beds and gathers existing-bed rows for each DAL release, while the shift-request path
' sets statuses and then lets ValidateRequest decide whether the DAL save runs. Several of these
' methods return Object, so either a Boolean or a message string can come back to the caller.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Declares no fields. Internal calls such as SaveBedAllocation to GetRmallDetails simply open
''' further DAL instances, so the class can be created freely and its methods called in any order.
''' </summary>
Public Class InPatientBLL
    ''' <summary>
    ''' The front-desk filter text goes to the DAL as given; omitting it sends an empty string.
    ''' </summary>
    Public Function GetInPatientListFrontDesk(Optional ByVal _sfilter As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetInPatientListFrontDesk(_sfilter)
    End Function
    ''' <summary>
    ''' All ten values go to the DAL in this same order. DischargeTimeLaps defaults to Nothing,
    ''' which for a DateTime is DateTime.MinValue, so a caller that omits it sends that minimum
    ''' date.
    ''' </summary>
    Public Function GetInPatientList(Optional ByVal OutletCode As String = "", Optional ByVal NSCode As String = "", _
                                     Optional ByVal ShowDischargedPatient As Boolean = False, Optional ByVal DischargeTimeLaps As DateTime = Nothing, Optional ByVal RowLimit As Boolean = False, Optional ByVal CallFrom As String = "", Optional ByVal filter As String = "", Optional ByVal UsCode As String = "", Optional ByVal sHandover As Boolean = False, Optional ByVal sFrom As String = "") As DataTable


        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetInPatientList(OutletCode, NSCode, ShowDischargedPatient, DischargeTimeLaps, RowLimit, CallFrom, filter, UsCode, sHandover, sFrom)
    End Function
    Public Function GetInPatientInfo(ByVal InPatientCode As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetInPatientInfo(InPatientCode)
    End Function
    ''' <summary>
    ''' The open list here and the closed list below take the same outlet and search arguments, and
    ''' both default to empty strings.
    ''' </summary>
    Public Function GetRelieveRequestList(Optional ByVal OutletCode As String = "", Optional ByVal SearchText As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetRelieveRequestList(OutletCode, SearchText)
    End Function
    Public Function GetRelieveRequestCloseList(Optional ByVal OutletCode As String = "", Optional ByVal SearchText As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetRelieveRequestCloseList(OutletCode, SearchText)
    End Function
    ''' <summary>
    ''' Actreldate defaults to Nothing, so an omitted actual relieve date reaches the DAL as
    ''' DateTime.MinValue. The Boolean result is the DAL's own.
    ''' </summary>
    Public Function RelieveRequestClose(ByVal IP_Code As String, ByVal HidIpcSlno As String, ByVal Remarks As String, Optional ByVal Actreldate As DateTime = Nothing) As Boolean
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.RelieveRequestClose(IP_Code, HidIpcSlno, Remarks, Actreldate)
    End Function
    Public Function DischargeDetail(ByVal InPatientCode As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.DischargeDetail(InPatientCode)
    End Function


    Public Function GetInPatientADDITIONALInfo(ByVal InPatientCode As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetInPatientADDITIONALInfo(InPatientCode)
    End Function

    ''' <summary>
    ''' referenceData is optional and is forwarded as an empty string when not given.
    ''' </summary>
    Public Function GetIPinitialAssessment(ByVal InPatientCode As String, Optional ByVal referenceData As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetIPinitialAssessment(InPatientCode, referenceData)
    End Function
    Public Function GetIPpainAssessment(ByVal InPatientCode As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetIPpainAssessment(InPatientCode)
    End Function   'IPpainAssessment
    ''' <summary>
    ''' The lookup is keyed by a serial number and count pair of integers, not by an in-patient
    ''' code.
    ''' </summary>
    Public Function GetIPpainMedicines(ByVal pan_slno As Integer, ByVal pan_cnt As Integer) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetIPpainMedicines(pan_slno, pan_cnt)
    End Function

    ''=====================BloodSugarDetails===========
    Public Function GetIPBloodSugarDetails(ByVal InPatientCode As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetIPBloodSugarDetails(InPatientCode)
    End Function

    ''=====================BARDEN SCORE====================
    Public Function GetIPBARDENdates(ByVal InPatientCode As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetIPBARDENdates(InPatientCode)
    End Function
    ''' <summary>
    ''' The date, shift, DESC and ColName values are passed unchanged alongside the in-patient code
    ''' to select one category score.
    ''' </summary>
    Public Function GetIPBARDENcategoryScore(ByVal InPatientCode As String, ByVal BR_DATE As Date, ByVal shift As String, ByVal DESC As String, ByVal ColName As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetIPBARDENcategoryScore(InPatientCode, BR_DATE, shift, DESC, ColName)
    End Function


    ''' <summary>
    ''' ReqDate is taken as a string and passed unparsed, so its format is whatever the DAL accepts.
    ''' An omitted reason is sent as an empty string.
    ''' </summary>
    Public Function RequestDischarge(ByVal InPatientCode As String, ByVal requester As String, ByVal ReqDate As String, ByVal DoctorCode As String, Optional ByVal requestReason As String = "") As Boolean
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.RequestDischarge(InPatientCode, requester, ReqDate, DoctorCode, requestReason)
    End Function

    Public Function CancelDischargeRequset(ByVal InPatientCode As String, ByVal requester As String) As Boolean
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.CancelDischargeRequset(InPatientCode, requester)
    End Function

    ''' <summary>
    ''' Takes only bed and room codes. It does not look up or need an in-patient code.
    ''' </summary>
    Public Function NS_DischargeBedUpdate(ByVal BedCode As String, ByVal RoomCode As String) As Boolean
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.NS_DischargeBedUpdate(BedCode, RoomCode)
    End Function
    ''' <summary>
    ''' ShowHold is a string flag, not a Boolean, and all three filters default to empty.
    ''' </summary>
    Public Function GetBedStatus(Optional ByVal OutletCode As String = "", Optional ByVal Filter As String = "", Optional ByVal ShowHold As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetBedStatus(OutletCode, Filter, ShowHold)
    End Function
    Public Function GetPatientBedInfoById(ByVal Ip_Code As String, Optional ByVal Callfrom As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetPatientBedInfoById(Ip_Code, Callfrom)
    End Function

    Public Function SearchRoom(Optional ByVal Search_Code As String = "", Optional ByVal bedOccup As String = "", Optional ByVal NsCode As String = "", Optional ByVal BdCode As String = "", Optional ByVal rtCode As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.SearchRoom(Search_Code, bedOccup, NsCode, BdCode, rtCode)
    End Function

    ''' <summary>
    ''' Returns a message string, not a status. That string is the validation text when the
    ''' duplicate check fails, one of two fixed sentences when the date or bed check fails, or the
    ''' DAL save result. It is the text "True" when no save branch runs: an allocation type other
    ''' than "B" or "P", or "B" with AllocatePatientBedtoBystander False.
    ''' </summary>
    Public Function SaveBedAllocation(ByVal _BedAllocationDto As BedAllocationDto, Optional ByVal _MultiOccup As String = "", Optional ByVal AllocatePatientBedtoBystander As Boolean = True) As String
        Dim _InPatientDal As New InPatientDAL
        ' Stays empty unless a patient-type row already exists for this IP number. In the "P"
        ' branch it carries that current allocation to the DAL.
        Dim _DisplayAllocationDto As New BedAllocationDto
        Dim errormsg As String = ""
        Dim serno As String = ""
        Dim Multibedno As String = ""
        Dim Multibedtype As String = ""
        Dim bedno As String = ""
        Dim _TblBedAllocationDetails As New DataTable
        Dim sBedNo As String = ""
        Dim sBedType As String = ""
        Dim sBedDate As String = ""
        ' The untyped validation result is converted to String, so a Boolean True becomes "True".
        ' Any other value skips all checks and is returned unchanged as the message.
        Dim result As String = VaildateIpNumberDuplication(_BedAllocationDto.PtNo, _BedAllocationDto.MultiHospitalCode)
        errormsg = result
        If result = "True" Then
            Dim _Count As Integer
            ' The serial comes from the current calendar year and hospital code. It is drawn
            ' before the date and bed checks, which may still reject the request, and only the "B"
            ' and "P" branches put it on the DTO.
            serno = _InPatientDal.GetSerialNumberForBedAllocation(Date.Now.Year, _BedAllocationDto.MultiHospitalCode)


            ' These are the rows of this IP number for the requested allocation type. They feed
            ' the date check and are also the table handed to the DAL when the bed is not
            ' multi-occupancy.
            _TblBedAllocationDetails = GetExistingBedDetailsByIpNo(_BedAllocationDto.IpNo, _BedAllocationDto.AllocationType)
            ' Rejects the request when any existing row of the same type was occupied later than
            ' the new OccupyDate. The date is spliced into the filter as a quoted literal, so its
            ' text must be comparable with RMD_OCCUPDATE by the DataTable expression parser.
            ' Example: an existing row at 14:00 and a new request at 09:00 the same day match the
            ' filter and produce the error.
            If _TblBedAllocationDetails.Rows.Count > 0 AndAlso _TblBedAllocationDetails.Select("RMD_OCCUPDATE > '" & _BedAllocationDto.OccupyDate & "'").Length > 0 Then
                Dim ldupdateddate As DataTable = _TblBedAllocationDetails.Select("RMD_OCCUPDATE > '" & _BedAllocationDto.OccupyDate & "'").CopyToDataTable()
                If ldupdateddate.Rows.Count <> 0 Then
                    errormsg = "Current bed allocation date must be greater than Patient's pervious allocation Date!"
                    Return errormsg
                End If
            End If
            ' No type is given here, so the bed check sees every allocation of this IP number,
            ' whether patient or bystander.
            Dim _AllocbedTable As DataTable = GetExistingBedDetailsByIpNo(_BedAllocationDto.IpNo)
            ' Example: if the IP number already holds BedNo with RMC_OCCUPBY "B", the message is
            ' "By Stander Already Occupied in the Bed!". Any other occupant code is reported as
            ' "Patient".
            If _AllocbedTable.Rows.Count > 0 AndAlso _AllocbedTable.Select("BD_CODE = '" & _BedAllocationDto.BedNo & "'").Length > 0 Then
                Dim lduplicatebed As DataTable = _AllocbedTable.Select("BD_CODE = '" & _BedAllocationDto.BedNo & "'").CopyToDataTable()
                If lduplicatebed.Rows.Count <> 0 Then
                    Dim lsAlloctedFor As String = IIf(lduplicatebed.Rows(0)("RMC_OCCUPBY").ToString = "B", "By Stander", "Patient")
                    errormsg = "" + lsAlloctedFor + " Already Occupied in the Bed!"
                    Return errormsg
                End If
            End If
            ' Only "B" (bystander) and "P" (patient) reach a DAL save. The DAL's return text
            ' replaces errormsg.
            Select Case _BedAllocationDto.AllocationType
                Case "B"
                    ' When this flag is False, no save happens and errormsg still holds the
                    ' validation text "True".
                    If AllocatePatientBedtoBystander Then
                        ' The fresh serial is placed on the request DTO so the DAL can write the
                        ' new allocation under it.
                        _BedAllocationDto.Slno = serno

                        ' For a multi-occupancy bed, the DAL receives the bed's GetRmallDetails
                        ' rows instead of the typed existing-detail table. Both arms of the
                        ' row-count test make the same call, so an empty table is passed as well.
                        If _MultiOccup = "Y" Then
                            Dim _AllocMultiOccupbed As New DataTable
                            _AllocMultiOccupbed = GetRmallDetails(_BedAllocationDto.BedNo)

                            If _AllocMultiOccupbed.Rows.Count > 0 Then
                                errormsg = _InPatientDal.SaveBedForBystander(_BedAllocationDto, _AllocMultiOccupbed, _MultiOccup)
                            Else
                                errormsg = _InPatientDal.SaveBedForBystander(_BedAllocationDto, _AllocMultiOccupbed, _MultiOccup)
                            End If

                        Else
                            errormsg = _InPatientDal.SaveBedForBystander(_BedAllocationDto, _TblBedAllocationDetails, _MultiOccup)
                        End If
                    End If

                ' Looks up the patient-type row of this IP number again. Only the first returned
                ' row is copied into _DisplayAllocationDto.
                Case "P"
                    'previously discharge patient form deleting entry from  BM_RMDETAILS table.so with checking byStander allocation in that bed is getting as a patient when we discharge bystander.
                    Dim _ExistingBedDetailsTable As New DataTable
                    _BedAllocationDto.Slno = serno
                    _ExistingBedDetailsTable = _InPatientDal.GetExistingBedDetails(_BedAllocationDto.IpNo, _BedAllocationDto.AllocationType)
                    If _ExistingBedDetailsTable.Rows.Count > 0 Then
                        _DisplayAllocationDto.BedNo = _ExistingBedDetailsTable.Rows(0)("BD_CODE").ToString
                        _DisplayAllocationDto.AllocationType = _ExistingBedDetailsTable.Rows(0)("RMC_OCCUPBY").ToString
                        _DisplayAllocationDto.OccupyDate = _ExistingBedDetailsTable.Rows(0)("RMD_OCCUPDATE").ToString
                        _DisplayAllocationDto.Slno = _ExistingBedDetailsTable.Rows(0)("RM_SLNO").ToString
                        _DisplayAllocationDto.UserCode = _ExistingBedDetailsTable.Rows(0)("US_CODE").ToString
                        _DisplayAllocationDto.RoomCategory = _ExistingBedDetailsTable.Rows(0)("RMC_RCCODE").ToString
                        ' A DBNull PK_CODE becomes an empty string so the DTO never holds DBNull.
                        _DisplayAllocationDto.pkCode = IIf(Not IsDBNull(_ExistingBedDetailsTable.Rows(0).Item("PK_CODE")), _ExistingBedDetailsTable.Rows(0).Item("PK_CODE").ToString, "")
                        ' A non-blank newByStandRoomType on the request overrides the stored
                        ' RMC_RTCODE. Nothing, empty or whitespace-only text keeps the stored room
                        ' type.
                        If Not IsNothing(_BedAllocationDto.newByStandRoomType) AndAlso _BedAllocationDto.newByStandRoomType.Trim.Length > 0 Then
                            _DisplayAllocationDto.RoomType = _BedAllocationDto.newByStandRoomType
                        Else
                            _DisplayAllocationDto.RoomType = _ExistingBedDetailsTable.Rows(0)("RMC_RTCODE").ToString
                        End If

                    End If
                    ' This is the same multi-occupancy swap as the bystander branch. The bed's own
                    ' rows replace _TblBedAllocationDetails, and an empty result is still passed.
                    If _MultiOccup = "Y" Then
                        Dim _AllocMultiOccupbed As New DataTable
                        _AllocMultiOccupbed = GetRmallDetails(_BedAllocationDto.BedNo)

                        If _AllocMultiOccupbed.Rows.Count > 0 Then
                            errormsg = _InPatientDal.AllocateBedForPatient(_BedAllocationDto, _DisplayAllocationDto, _AllocMultiOccupbed, _MultiOccup, AllocatePatientBedtoBystander)
                        Else
                            errormsg = _InPatientDal.AllocateBedForPatient(_BedAllocationDto, _DisplayAllocationDto, _AllocMultiOccupbed, _MultiOccup, AllocatePatientBedtoBystander)
                        End If

                    Else
                        errormsg = _InPatientDal.AllocateBedForPatient(_BedAllocationDto, _DisplayAllocationDto, _TblBedAllocationDetails, _MultiOccup, AllocatePatientBedtoBystander)
                    End If
                ' Any other allocation type returns the validation text "True" without saving.
                Case Else
                    Return errormsg
            End Select

            Return errormsg
        End If
        Return errormsg
    End Function

    ''' <summary>
    ''' SaveBedAllocation calls this both with the requested type, for its date check, and without
    ''' one, for its duplicate-bed check. SaveBedRelease calls it with each bed's type.
    ''' </summary>
    Public Function GetExistingBedDetailsByIpNo(ByVal Ip_No As String, Optional ByVal Alloc_Type As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetExistingBedDetails(Ip_No, Alloc_Type)
    End Function

    Public Function GetBedDetailsOfPatientByIpNo(ByVal Ip_No As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetBedDetailsOfPatientByIpNo(Ip_No)
    End Function

    Public Function GetPatientRommRentDetails(ByVal ipno As String, ByVal mhcode As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetPatientRommRentDetails(ipno, mhcode)
    End Function

    Public Function GetTransferredDoctorDetails(ByVal ipno As String, ByVal mhcode As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetTransferredDoctorDetails(ipno, mhcode)
    End Function

    ''' <summary>
    ''' Each bed is released in turn, and True is returned only when every DAL call succeeded. An
    ''' empty list makes no calls and returns False.
    ''' </summary>
    Public Function SaveBedRelease(ByVal ReleaseBeds As List(Of BedAllocationDto), Optional ByVal _MultiOccup As String = "", Optional ByVal ByStanderDto As BedAllocationDto = Nothing) As Boolean
        Dim _InPatientDal As New InPatientDAL
        Dim serno As String
        ' This list is created once, outside the loop, and never cleared. Each DAL release
        ' therefore receives the rows gathered for the current bed and for every earlier bed in
        ' ReleaseBeds. Example: two beds whose IP numbers hold one row each pass one DTO on the
        ' first call and two on the second.
        Dim list As New List(Of BedAllocationDto)
        Dim _GetOccupiedBedstatus As New DataTable
        ' _Retval holds only the latest bed's outcome, while _Failed stays True once any bed has
        ' failed. One failed bed therefore makes the final result False even if later beds
        ' succeed.
        Dim _Retval As Boolean
        Dim _Failed As Boolean = False
        For Each bedAllocationdto In ReleaseBeds
            Dim currentBed As BedAllocationDto = bedAllocationdto
            Dim _Count As Integer
            ' A serial is drawn for every bed in the list, from the current year and that bed's
            ' own hospital code.
            serno = _InPatientDal.GetSerialNumberForBedAllocation(Date.Now.Year, bedAllocationdto.MultiHospitalCode)

            ' These rows are limited to this bed's allocation type and are handed to the DAL when
            ' the bed is not multi-occupancy.
            _GetOccupiedBedstatus = GetExistingBedDetailsByIpNo(bedAllocationdto.IpNo, bedAllocationdto.AllocationType)
            'previously discharge patient form deleting entry from  BM_RMDETAILS table.so with checking byStander allocation in that bed is getting as a patient when we discharge bystander.
            Dim _ExistingBedDetailsTable As New DataTable
            bedAllocationdto.Slno = serno
            ' Unlike the typed lookup above, this fetches every allocation of the IP number. Each
            ' row becomes a DTO appended to the shared list.
            _ExistingBedDetailsTable = _InPatientDal.GetExistingBedDetails(bedAllocationdto.IpNo)
            If _ExistingBedDetailsTable.Rows.Count > 0 Then

                For Each row In _ExistingBedDetailsTable.Rows
                    Dim _DisplayAllocationDto As New BedAllocationDto
                    _DisplayAllocationDto.BedNo = row("BD_CODE").ToString
                    _DisplayAllocationDto.AllocationType = row("RMC_OCCUPBY").ToString
                    _DisplayAllocationDto.OccupyDate = row("RMD_OCCUPDATE").ToString
                    _DisplayAllocationDto.Slno = row("RM_SLNO").ToString
                    _DisplayAllocationDto.UserCode = row("US_CODE").ToString
                    _DisplayAllocationDto.RoomCategory = row("RMC_RCCODE").ToString
                    _DisplayAllocationDto.RoomType = row("RMC_RTCODE").ToString
                    ' A DBNull PK_CODE is stored as an empty string, matching SaveBedAllocation.
                    _DisplayAllocationDto.pkCode = IIf(Not IsDBNull(row("PK_CODE")), row("PK_CODE").ToString(), "")
                    list.Add(_DisplayAllocationDto)
                Next
            End If
            ' For multi-occupancy, the bed's GetRmallDetails rows replace the typed table. Both
            ' arms make the same call whether or not rows came back.
            If _MultiOccup = "Y" Then
                Dim _AllocMultiOccupbed As New DataTable
                _AllocMultiOccupbed = GetRmallDetails(bedAllocationdto.BedNo)

                If _AllocMultiOccupbed.Rows.Count > 0 Then
                    _Retval = _InPatientDal.SaveBedRelease(bedAllocationdto, list, _AllocMultiOccupbed, _MultiOccup, ByStanderDto)
                Else
                    _Retval = _InPatientDal.SaveBedRelease(bedAllocationdto, list, _AllocMultiOccupbed, _MultiOccup, ByStanderDto)
                End If

            Else
                _Retval = _InPatientDal.SaveBedRelease(bedAllocationdto, list, _GetOccupiedBedstatus, _MultiOccup, ByStanderDto)
            End If
            ' A failure does not stop the loop. Remaining beds are still released and only the
            ' final result reflects the failure.
            If Not _Retval Then _Failed = True


        Next
        Return _Retval AndAlso Not _Failed

    End Function

    ''' <summary>
    ''' Has no As clause, so it returns Object. When validation yields any Boolean, including False,
    ''' the DAL shift result is returned. Any other validation value, such as a message, is returned
    ''' as is without saving.
    ''' </summary>
    Public Function SaveBedShift(ByVal BedAllocDto As BedAllocationDto)
        Dim _InPatientDal As New InPatientDAL

        Dim result = VaildateIpNumberDuplication(BedAllocDto.PtNo, BedAllocDto.MultiHospitalCode)
        If TypeOf (result) Is Boolean Then
            Return _InPatientDal.SaveBedShift(BedAllocDto)
        Else
            Return result
        End If
    End Function

    ''' <summary>
    ''' Fetches a transfer serial for hospital Hcode and stamps TransDate with the local current
    ''' time before saving. An empty serial skips the save and returns False, yet the DTO keeps both
    ''' assigned values.
    ''' </summary>
    Public Function TransPatientDoctor(ByVal _transDocDto As TransferDoctorDto, ByVal Hcode As String) As Boolean
        Dim _InPatientDal As New InPatientDAL
        _transDocDto.TransSlNo = _InPatientDal.TransSlNo(Hcode)
        _transDocDto.TransDate = Date.Now
        If _transDocDto.TransSlNo.Length <> 0 Then
            Return _InPatientDal.TransPatientDoctor(_transDocDto)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Has no return type, so callers must inspect the value. SaveBedAllocation compares its string
    ''' form to "True", while SaveBedShift only checks whether it is a Boolean.
    ''' </summary>
    Public Function VaildateIpNumberDuplication(ByVal Pt_No As String, ByVal MhCode As String)
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.VaildateIpNumberDuplication(Pt_No, MhCode)
    End Function

    Public Function GetAllLabOutlets(Optional ByVal HoCode As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetAllLabOutlets(HoCode)
    End Function

    ''' <summary>
    ''' Takes the IP number as text and returns the DAL's discharge rows. DischargeDetail above is
    ''' keyed by in-patient code instead.
    ''' </summary>
    Public Function GetDischargeDetails(ByVal IPNumber As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetDischargeDetails(IPNumber)
    End Function

    Public Function GetAllDoctors() As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetAllDoctors()
    End Function
    ''' <summary>
    ''' An omitted search value is sent as an empty string, leaving filtering to the DAL.
    ''' </summary>
    Public Function GetCategoryListByLabCode(ByVal LabCode As String, Optional ByVal Searchval As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetCategoryListByLabCode(LabCode, Searchval)
    End Function
    ''' <summary>
    ''' ConsultType defaults to "O" and favChkd to False. All ten values go to the DAL in this exact
    ''' order.
    ''' </summary>
    Public Function GetProcedureList(ByVal CatCode As String, ByVal OuCode As String, Optional ByVal Searchval As String = "", Optional ByVal mhCode As String = "", Optional ByVal pdcode As String = "", Optional ByVal DoCode As String = "", Optional ByVal favChkd As Boolean = False, Optional ByVal ConsultType As String = "O", Optional ByVal scCode As String = "", Optional ByVal rcCode As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetProcedureList(CatCode, OuCode, Searchval, mhCode, pdcode, DoCode, favChkd, ConsultType, scCode, rcCode)
    End Function
    Public Function GetProcedureTime(Optional ByVal Searchval As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetProcedureTime(Searchval)
    End Function
    Public Function GetContainers() As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetContainers()
    End Function
    ''' <summary>
    ''' The request number comes back as text generated by the DAL for hospital MHCode.
    ''' </summary>
    Public Function GetProcedureReqNumber(ByVal MHCode As String) As String
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetProcedureReqNumber(MHCode)
    End Function
    ''' <summary>
    ''' The DAL's answer is returned as a String, not a Boolean.
    ''' </summary>
    Public Function CheckINPatientExist(ByVal InpatientNo As String) As String
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.CheckINPatientExist(InpatientNo)
    End Function
    Public Function getInPatientInsurNo(ByVal InPatientNo As String, Optional ByVal ScCode As String = "") As String
        Dim objInPatientDal As New InPatientDAL
        Return objInPatientDal.getInPatientInsurNo(InPatientNo, ScCode)
    End Function

    Public Function GetCreditLimit(ByVal InPatientCode As String) As String
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetCreditLimit(InPatientCode)
    End Function
    Public Function GetAllPharmacies() As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetAllPharmacies()
    End Function

    ''' <summary>
    ''' InsurSlno is optional. Omitting it sends an empty string alongside the in-patient code.
    ''' </summary>
    Public Function InsuranceScheme(ByVal InPatientCode As String, Optional ByVal InsurSlno As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.InsuranceScheme(InPatientCode, InsurSlno)
    End Function


    Public Function GetBasicProcedureRate(Optional ByVal ProCode As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetBasicProcedureRate(ProCode)
    End Function

    Public Function GetNSDiagnosisList(ByVal PtNo As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetNSDiagnosisList(PtNo)
    End Function

    Public Function GetIPCrossVisitCode() As String
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetIPCrossVisitCode()
    End Function

    Public Function GetPatientAdmissonsList(ByVal PatientNo As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetPatientAdmissonsList(PatientNo)
    End Function

    ''' <summary>
    ''' sIPno is optional. Omitting it sends an empty string to the DAL.
    ''' </summary>
    Public Function GetPatientAdmissonsListForPrint(ByVal PatientNo As String, Optional ByVal sIPno As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetPatientAdmissonsListForPrint(PatientNo, sIPno)
    End Function
    Public Function GetPatientVisitListForPrint(ByVal PatientNo As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetPatientVisitListForPrint(PatientNo)
    End Function
    Public Function GetPatientDataForAdmissionPrint(ByVal IPNO As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetPatientDataForAdmissionPrint(IPNO)
    End Function
    ''' <summary>
    ''' VscSlno is optional here, while the Gastro variant further down requires it.
    ''' </summary>
    Public Function GetPatient_AdmissionTreatmentSummary(ByVal PatientNo As String, ByVal AdmitDate As Date, Optional ByVal VscSlno As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetPatient_AdmissionTreatmentSummary(PatientNo, AdmitDate, VscSlno)
    End Function

    Public Function GetPatientRecordData(ByVal PatientNo As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetPatientRecordData(PatientNo)
    End Function
    'Checklist Add on
    Public Function GetCheckList() As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetChecklist
    End Function

    Public Function GetCheckListDesc(ByVal PatientNo As String, ByVal CkCode As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetCheckListDesc(PatientNo, CkCode)
    End Function

    ''' <summary>
    ''' PatType defaults to an empty string. The other three keys are required.
    ''' </summary>
    Public Function GetCheckListDate(ByVal PatientNo As String, ByVal IpNo As String, ByVal CkCode As String, Optional ByVal PatType As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetCheckListDate(PatientNo, IpNo, CkCode, PatType)
    End Function


    ''' <summary>
    ''' Forwards seven values, including MHCODE, which the two VIP list methods further down do not
    ''' accept.
    ''' </summary>
    Public Function GetEMRInPatientList(ByVal DoCode As String, ByVal Gddate As Date, Optional ByVal nsCode As String = "", Optional ByVal PatientType As String = "", Optional ByVal Dishours As String = "", Optional ByVal sFilter As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetEMRInPatientList(DoCode, Gddate, nsCode, PatientType, Dishours, sFilter, MHCODE)
    End Function

    ''' <summary>
    ''' The room-type and room-category searches below take the same optional search code and
    ''' hospital code.
    ''' </summary>
    Public Function SearchRoomType(Optional ByVal Search_Code As String = "", Optional ByVal MhCode As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.SearchRoomType(Search_Code, MhCode)
    End Function

    Public Function SearchRoomCategory(Optional ByVal Search_Code As String = "", Optional ByVal MhCode As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.SearchRoomCategory(Search_Code, MhCode)
    End Function

    ''' <summary>
    ''' Returns Object holding "Success", "Error", or the "Pending Request Exists" text passed
    ''' through from ValidateRequest.
    ''' </summary>
    Public Function SaveBedShiftRequest(ByVal BedShiftReqDto As BedShiftRequestDto)
        Dim _InPatientDal As New InPatientDAL
        'To handle dischargeBedUpdate mode
        If BedShiftReqDto.CurrentRCategoryCode.Equals(BedShiftReqDto.RequiredRCategoryCode) AndAlso BedShiftReqDto.RoomICU.Equals("N") Then
            BedShiftReqDto.AssestStatus = "C"
            BedShiftReqDto.IpAppStatus = "P"
        Else
            If _InPatientDal.GetAssessmentEnabled() = "N" Then
                BedShiftReqDto.AssestStatus = "C"
            Else
                BedShiftReqDto.AssestStatus = "P"
            End If
            BedShiftReqDto.IpAppStatus = "P"
        End If
        ' Statuses are written onto the DTO before validation, so the caller's object keeps them
        ' even when the request is rejected.
        Dim result = ValidateRequest(BedShiftReqDto.PatientNo, BedShiftReqDto.IpNumber, BedShiftReqDto.MultiHospitalCode, BedShiftReqDto.EditMode, BedShiftReqDto.CancelMode)
        ' ValidateRequest returns a Boolean for every code except 1. Only a True result reaches
        ' the save; a False result returns "Error", and "Pending Request Exists" is returned as is.
        If TypeOf (result) Is Boolean AndAlso CBool(result) Then
            If _InPatientDal.SaveBedShiftRequest(BedShiftReqDto) Then
                Return "Success"
            Else
                Return "Error"
            End If
        ElseIf TypeOf (result) Is Boolean Then
            Return "Error"
        Else
            Return result
        End If
    End Function

    ''' <summary>
    ''' The whole list is marked in one DAL call. Its Boolean result is mapped to "Success" or
    ''' "Error" text.
    ''' </summary>
    Public Function MarkBedShift(ByVal BedShiftReqDtoLst As List(Of BedShiftRequestDto)) As String
        Dim _InPatientDal As New InPatientDAL

        If _InPatientDal.MarkBedShift(BedShiftReqDtoLst) Then
            Return "Success"
        Else
            Return "Error"
        End If

    End Function

    Public Function GetDetailsForShiftRequest(ByVal Pt_no As String, ByVal Ip_no As String, ByVal MhCode As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetDetailsForShiftRequest(Pt_no, Ip_no, MhCode)
    End Function
    ''' <summary>
    ''' Returns Object. Example: a DAL code of 2 or -1 falls to Case Else and becomes False, which
    ''' SaveBedShiftRequest reports as "Error".
    ''' </summary>
    Public Function ValidateRequest(ByVal Pt_No As String, ByVal IP_No As String, ByVal MhCode As String, Optional ByVal EditMode As String = "", Optional ByVal CancelMode As String = "")
        Dim _InPatientDal As New InPatientDAL
        Select Case _InPatientDal.ValidateShiftRequest(Pt_No, IP_No, MhCode, EditMode, CancelMode)
            Case 0
                Return True
            Case 1
                Return "Pending Request Exists"
            Case Else
                Return False
        End Select
    End Function
    Public Function GetPendingShiftRequests(Optional ByVal MhCode As String = "", Optional ByVal OuCode As String = "", Optional ByVal ShiftMarked As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetPendingShiftRequests(MhCode, OuCode, ShiftMarked)
    End Function
    ''' <summary>
    ''' Exposes the same flag that SaveBedShiftRequest reads directly from its own DAL instance.
    ''' </summary>
    Public Function GetAssessmentEnabled() As String
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetAssessmentEnabled()
    End Function
    Public Function GetPatientAdmissonsIPTreatment(ByVal PatientNo As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetPatientAdmissonsIPTreatment(PatientNo)
    End Function
    ''' <summary>
    ''' Forwards to the DAL's GetEMRVIPInPatientList, whose name differs from this method's. It
    ''' takes no hospital code.
    ''' </summary>
    Public Function GetEMRVIPInPatientListVulnarable(ByVal DoCode As String, ByVal Gddate As Date, Optional ByVal nsCode As String = "", Optional ByVal PatientType As String = "", Optional ByVal Dishours As String = "", Optional ByVal sFilter As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetEMRVIPInPatientList(DoCode, Gddate, nsCode, PatientType, Dishours, sFilter)
    End Function
    Public Function GetEMRVVIPInPatientListVulnarable(ByVal DoCode As String, ByVal Gddate As Date, Optional ByVal nsCode As String = "", Optional ByVal PatientType As String = "", Optional ByVal Dishours As String = "", Optional ByVal sFilter As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetEMRVVIPInPatientList(DoCode, Gddate, nsCode, PatientType, Dishours, sFilter)
    End Function
    ''' <summary>
    ''' Unlike the non-Gastro summary, VscSlno has no default here.
    ''' </summary>
    Public Function GetPatient_AdmissionTreatmentSummaryGastro(ByVal PatientNo As String, ByVal AdmitDate As Date, ByVal VscSlno As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetPatient_AdmissionTreatmentSummaryGastro(PatientNo, AdmitDate, VscSlno)
    End Function
    ''' <summary>
    ''' The counter code and lab outlet code lookups below each take only an outlet code and return
    ''' text.
    ''' </summary>
    Public Function GetCounterCode(ByVal OuCode As String) As String
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetCounterCode(OuCode)
    End Function

    Public Function GetlaboucodeCode(ByVal OuCode As String) As String
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetlaboucodeCode(OuCode)
    End Function

    ''' <summary>
    ''' All twelve parameters default to empty strings and are forwarded in the same order. The
    ''' result is the DAL's success flag.
    ''' </summary>
    Public Function SaveQuickResult(Optional ByVal pt_no As String = "", Optional ByVal pd_code As String = "", Optional ByVal Result1 As String = "", Optional ByVal UserCode As String = "", Optional ByVal OuCode As String = "", Optional ByVal cnCode As String = "", Optional ByVal Remarks As String = "", Optional ByVal HoCode As String = "", Optional ByVal Unit As String = "", Optional ByVal ipno As String = "", Optional ByVal VisitNo As String = "", Optional ByVal _Callfrom As String = "") As Boolean
        Dim objInPatientDal As New InPatientDAL
        Return objInPatientDal.SaveQuickResult(pt_no, pd_code, Result1, UserCode, OuCode, cnCode, Remarks, HoCode, Unit, ipno, VisitNo, _Callfrom)
    End Function

    Public Function CheckBillcounter(Optional ByVal OuCode As String = "") As Boolean
        Dim objInPatientDal As New InPatientDAL
        Return objInPatientDal.CheckBillcounter(OuCode)
    End Function
    Public Function LoadProcedureUnits(ByVal PdCode As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.LoadProcedureUnits(PdCode)
    End Function

    ''' <summary>
    ''' pt_no and ip_no are optional. Only HoCode is required.
    ''' </summary>
    Public Function LoadQuickProcedureList(ByVal HoCode As String, Optional ByVal pt_no As String = "", Optional ByVal ip_no As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.LoadQuickProcedureList(HoCode, pt_no, ip_no)
    End Function
    Public Function LoadQuickProcedure(ByVal sWord As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.LoadQuickProcedure(sWord)
    End Function

    Public Function GetCurrentIpNumber(ByVal Ptno As String, ByVal MhCode As String) As String
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetCurrentIpNumber(Ptno, MhCode)
    End Function

    ''' <summary>
    ''' SaveBedAllocation and SaveBedRelease both call this for multi-occupancy beds to obtain the
    ''' bed's own rows.
    ''' </summary>
    Public Function GetRmallDetails(ByVal bedCode As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetRmallDetails(bedCode)
    End Function

    ''' <summary>
    ''' Forwards to the DAL's GetTemplateProcedureList.
    ''' </summary>
    Public Function GetTemplateProcedures(ByVal tempcode As String, Optional ByVal CallFrom As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetTemplateProcedureList(tempcode, CallFrom)
    End Function
    ''' <summary>
    ''' Forwards to the DAL's LoadPendingMedicineDetails.
    ''' </summary>
    Public Function LoadPendingMedicineList(ByVal IpNo As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.LoadPendingMedicineDetails(IpNo)
    End Function
    Public Function LoadPendingProcedureList(ByVal IpNo As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.LoadPendingProcedureList(IpNo)
    End Function

    ''' <summary>
    ''' Forwards to the DAL's CancelQuickResult, with the seven keys and reason in the same order.
    ''' </summary>
    Public Function CancelResult(ByVal PdCode As String, ByVal BMCSlno As String, ByVal BMCnt As String, ByVal PdCodeSub As String, ByVal PatientNo As String, ByVal Cancelreason As String, ByVal QrcSlno As String) As Boolean
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.CancelQuickResult(PdCode, BMCSlno, BMCnt, PdCodeSub, PatientNo, Cancelreason, QrcSlno)

    End Function
    ''' <summary>
    ''' The current status of one allocation row is identified by IP number, bed, occupant type and
    ''' serial together, and returned as text.
    ''' </summary>
    Public Function GetCrntBedStatus(ByVal IpNO As String, ByVal BdCode As String, ByVal OccupBy As String, ByVal RmSlno As String) As String
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetCrntBedStatus(IpNO, BdCode, OccupBy, RmSlno)
    End Function

    ''' <summary>
    ''' The DAL returns a String rather than a Boolean for this occupy-date check.
    ''' </summary>
    Public Function CheckOccupDate(ByVal _OccuDate As Date, ByVal _ipno As String) As String
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.CheckOccupDate(_OccuDate, _ipno)
    End Function
    Public Function GetDischargeRequestDetails(ByVal ipno As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetDischargeRequestDetails(ipno)
    End Function

    ''' <summary>
    ''' The current date comes from the DAL as a DataTable, not from the local clock used by
    ''' TransPatientDoctor.
    ''' </summary>
    Public Function GetCurrentDate() As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetCurrentDate()
    End Function

    Public Function CheckProcRateShowStatus(Optional ByVal _Callfrom As String = "") As Boolean
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.CheckProcRateShowStatus(_Callfrom)
    End Function

    Public Function GetNSOPDiagnosisList(ByVal PtNo As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetNSOPDiagnosisList(PtNo)
    End Function
    Public Function GetSurgeryDate(ByVal _ipNo As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetSurgeryDate(_ipNo)
    End Function
    ''' <summary>
    ''' Uses the fully qualified DAL type, which is the same class the imports already bring in.
    ''' </summary>
    Public Function GetOutletIp(ByVal mhcode As String) As DataTable
        Dim objInPatientDal As New Cylaza.Sysatro.CAS.SqlDataLayer.InPatientDAL
        Return objInPatientDal.GetOutletIp(mhcode)
    End Function
    ''' <summary>
    ''' Only PatientNo is required. The four optional filters default to empty strings.
    ''' </summary>
    Public Function GetPatientVisitListData(ByVal PatientNo As String, Optional ByVal DoctorCode As String = "", Optional ByVal VisitSlNo As String = "", Optional ByVal VisitDateTime As String = "", Optional ByVal CallFrom As String = "") As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetPatientVisitListData(PatientNo, DoctorCode, VisitSlNo, VisitDateTime, CallFrom)
    End Function
    ''' <summary>
    ''' ShowRestrictTS defaults to False.
    ''' </summary>
    Public Function GetOPConsultationData(ByVal PatientNo As String, ByVal DoctorCode As String, ByVal VisitSlNo As String, Optional ByVal ShowRestrictTS As Boolean = False) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetOPConsultationData(PatientNo, DoctorCode, VisitSlNo, ShowRestrictTS)
    End Function
    Public Function GetPatientBedCode(ByVal Ip_No As String) As DataTable
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.GetPatientBedCode(Ip_No)
    End Function
    ''' <summary>
    ''' The migration answer comes back as a String rather than a Boolean.
    ''' </summary>
    Public Function IsMigratedData(ByVal pt_no As String, ByVal ip_no As String) As String
        Dim _InPatientDal As New InPatientDAL
        Return _InPatientDal.IsMigratedData(pt_no, ip_no)
    End Function
End Class
