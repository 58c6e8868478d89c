' Passes display-system requests straight to TVDisplaySystemDAL and returns its DataTable,
' Boolean, Integer or Long result unchanged. The requests cover consulting rooms, room and doctor
' mappings, display units, messages, token numbering and calling, counters, pharmacy and lab
' mappings, and theatre status. No method here checks, converts or combines values, so the data
' layer decides what an empty filter or a zero serial means. Some methods reuse the one DAL built
' in the constructor, and others create a DAL inside the call, so this layer links no call to the
' next. Option Strict Off lets implicit narrowing conversions and late binding compile in this
' file.
Option Strict Off
Option Explicit On

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class TVDisplaySystemBLL

    ''' <summary>
    ''' One DAL per BLL instance, shared by every method that does not build its own, so its
    ''' lifetime matches the BLL object.
    ''' </summary>
    Private _tvDiplaySystemDAL As TVDisplaySystemDAL

    ''' <summary>
    ''' The only constructor, so the shared field is always set before any method that uses it can
    ''' run.
    ''' </summary>
    Public Sub New()
        _tvDiplaySystemDAL = New TVDisplaySystemDAL
    End Sub

    ''' <summary>
    ''' No validation happens here, and the DAL's Boolean is returned as is.
    ''' </summary>
    Public Function SaveTVConsultingRooms(ByVal _TVRooms As TVConsultingRooms) As Boolean
        Return _tvDiplaySystemDAL.SaveTVConsultingRooms(_TVRooms)
    End Function
    ''' <summary>
    ''' The Integer result comes straight from the DAL, which defines its meaning; MhCode travels
    ''' separately from the DTO rather than being read from it.
    ''' </summary>
    Public Function DuplicateTVConsultingRooms(ByVal _TVRooms As TVConsultingRooms,ByVal MhCode As String) As Integer
        Return _tvDiplaySystemDAL.DuplicateTVConsultingRooms(_TVRooms,MhCode)
    End Function
    ''' <summary>
    ''' Omitted filters reach the DAL as empty strings, for example GetTVConsultingRooms("A1") sends
    ''' "A1", "", "", "".
    ''' </summary>
    Public Function GetTVConsultingRooms(ByVal MhCode As String, Optional ByVal TrnSlNo As String = "", Optional ByVal SearchVal As String = "", Optional ByVal SelRoomCode As String = "") As DataTable
        Return _tvDiplaySystemDAL.GetTVConsultingRooms(MhCode, TrnSlNo, SearchVal, SelRoomCode)
    End Function
    ''' <summary>
    ''' The extra mode argument, empty by default, is forwarded in last position with the other
    ''' filters.
    ''' </summary>
    Public Function GetTVConsultingRoomsforSearch(ByVal MhCode As String, Optional ByVal SearchVal As String = "", Optional ByVal SelRoomCode As String = "",Optional byval mode As String="") As DataTable
        Return _tvDiplaySystemDAL.GetTVConsultingRoomsforSearch(MhCode, SearchVal, SelRoomCode,mode)
    End Function
    ''' <summary>
    ''' When no user code is given, the DAL receives an empty string for sUsCode.
    ''' </summary>
    Public Function DeleteTVConsultingRooms(ByVal TrnSlNo As String, ByVal MhCode As String, Optional ByVal sUsCode As String = "") As Boolean
        Return _tvDiplaySystemDAL.DeleteTVConsultingRooms(TrnSlNo, MhCode, sUsCode)
    End Function
    ''' <summary>
    ''' sType defaults to empty here and in DeleteDisplayRoomMapping, so both pass "" unless the
    ''' caller picks a type.
    ''' </summary>
    Public Function SaveDisplayRoomMapping(ByVal _TVDispRooms As TVDisplayRoomsMappingDto, Optional ByVal sType As String = "") As Boolean
        Return _tvDiplaySystemDAL.SaveDisplayRoomMapping(_TVDispRooms, sType)
    End Function
    Public Function GetDisplayRoomMapping(ByVal MhCode As String, Optional ByVal TmnSlNo As String = "", Optional ByVal SelRoomCode As String = "") As DataTable
        Return _tvDiplaySystemDAL.GetDisplayRoomMapping(MhCode, TmnSlNo, SelRoomCode)
    End Function
    Public Function GetDisplayRoom(ByVal MhCode As String, Optional ByVal TmnSlNo As String = "", Optional ByVal SelRoomCode As String = "") As DataTable
        Return _tvDiplaySystemDAL.GetDisplayRoom(MhCode, TmnSlNo, SelRoomCode)
    End Function
    Public Function DeleteDisplayRoomMapping(ByVal TmnSlNo As String, ByVal MhCode As String, Optional ByVal sUsCode As String = "", Optional ByVal sType As String = "") As Boolean
        Return _tvDiplaySystemDAL.DeleteDisplayRoomMapping(TmnSlNo, MhCode, sUsCode, sType)
    End Function

    ''' <summary>
    ''' This lookup takes HoCode, not MhCode, so callers must supply that code.
    ''' </summary>
    Public Function GetRadEquipments(ByVal HoCode As String, Optional ByVal SearchVal As String = "", Optional ByVal SelEquipmentCode As String = "") As DataTable
        Return _tvDiplaySystemDAL.GetRadEquipments(HoCode, SearchVal, SelEquipmentCode)
    End Function

    ''' <summary>
    ''' Rooms and displays are identified here by Integer serials, while most other methods in this
    ''' class take serials as strings.
    ''' </summary>
    Public Function SaveRoomMapping(ByVal RoomSlNo As Integer, ByVal DisplaySlNo As Integer) As Boolean
        Return _tvDiplaySystemDAL.SaveRoomMapping(RoomSlNo, DisplaySlNo)
    End Function
    ''' <summary>
    ''' Both Type and oucode default to empty and are forwarded in the order MhCode, TmnSlNo,
    ''' SelRoomCode, Type, oucode.
    ''' </summary>
    Public Function GetDisplayRoomForEqAndDoc(ByVal MhCode As String, Optional ByVal TmnSlNo As String = "", Optional ByVal SelRoomCode As String = "", Optional ByVal Type As String = "", Optional Byval oucode as String ="") As DataTable
        Return _tvDiplaySystemDAL.GetDisplayRoomForEqAndDoc(MhCode, TmnSlNo, SelRoomCode, Type,oucode)
    End Function

    Public Function GetManageDisplay(ByVal MhCode As String, Optional ByVal DisplaySlNo As String = "") As DataTable
        Return _tvDiplaySystemDAL.GetManageDisplay(MhCode, DisplaySlNo)
    End Function
    ''' <summary>
    ''' Deletion needs two serials, TrnSlNo and TdnSlno, plus an optional user code.
    ''' </summary>
    Public Function DeleteManageDispaly(ByVal TrnSlNo As String, ByVal TdnSlno As String, Optional ByVal sUsCode As String = "") As Boolean
        Return _tvDiplaySystemDAL.DeleteManageDispaly(TrnSlNo, TdnSlno, sUsCode)
    End Function
    ''' <summary>
    ''' Builds its own DAL for this call instead of using the shared field, and discards it on
    ''' return.
    ''' </summary>
    Public Function LoadDisplayDevice(Optional ByVal mhcode As String = "") As DataTable
        Dim tvDiplaySystemDAL As New TVDisplaySystemDAL
        Return tvDiplaySystemDAL.LoadDisplayDevice(mhcode)
    End Function
    ''' <summary>
    ''' The DAL's fifth argument is always an empty string here, so callers cannot set it through
    ''' this method.
    ''' </summary>
    Public Function LoadTokensinTV(Optional ByVal mhcode As String = "", Optional ByVal dispSlno As String = "", Optional ByVal slnos As String = "", Optional byval DoCode As String ="") As DataTable
        Dim tvDiplaySystemDAL As New TVDisplaySystemDAL
        Return tvDiplaySystemDAL.LoadTokensinTV(mhcode, dispSlno, slnos,DoCode, "")
    End Function
    ''' <summary>
    ''' slno defaults to 0, which the DAL receives unchanged when no unit is named.
    ''' </summary>
    Public Function LoadDisplayUnit(ByVal mhcode As String, Optional ByVal slno As Integer = 0) As DataTable
        Dim tvDiplaySystemDAL As New TVDisplaySystemDAL
        Return tvDiplaySystemDAL.LoadDisplayUnit(mhcode, slno)
    End Function
    ''' <summary>
    ''' The match result comes back as a DataTable, so callers judge the outcome from its rows.
    ''' </summary>
    Public Function CheckIPAddress(Optional ByVal mhcode As String = "", Optional ByVal IPAddress As String = "") As DataTable
        Dim tvDiplaySystemDAL As New TVDisplaySystemDAL
        Return tvDiplaySystemDAL.CheckIPAddress(mhcode,IPAddress)
    End Function
    ''' <summary>
    ''' mode defaults to empty and is passed on beside the DTO.
    ''' </summary>
    Public Function SaveTVDisplayUnit(ByVal _TVDisplayUnit As TVDisplayUnitDto, Optional ByVal mode As String = "") As Boolean
        Dim tvDiplaySystemDAL As New TVDisplaySystemDAL
        Return tvDiplaySystemDAL.SaveTVDisplayUnit(_TVDisplayUnit, mode)
    End Function
    Public Function LoadTVMessages(Optional ByVal msg As String = "") As DataTable
        Dim tvDiplaySystemDAL As New TVDisplaySystemDAL
        Return tvDiplaySystemDAL.LoadTVMessages(msg)
    End Function
    ''' <summary>
    ''' A Date parameter defaulting to Nothing holds DateTime.MinValue rather than a null, so an
    ''' omitted date reaches the DAL as that minimum value.
    ''' </summary>
    Public Function LoadDrLeave(Optional ByVal DateFrm As Date = Nothing) As DataTable
        Dim tvDiplaySystemDAL As New TVDisplaySystemDAL
        Return tvDiplaySystemDAL.LoadDrLeave(DateFrm)
    End Function
    ''' <summary>
    ''' Each of the four filters defaults to an empty string and is forwarded in the same order.
    ''' </summary>
    Public Function LoadNextTokensinTV(Optional ByVal mhcode As String = "", Optional ByVal docode As String = "",Optional ByVal docsession As String = "",Optional ByVal sPtno As String="") As DataTable
        Dim tvDiplaySystemDAL As New TVDisplaySystemDAL
        Return tvDiplaySystemDAL.LoadNextTokensinTV(mhcode, docode, docsession,sPtno)
    End Function
    Public Function SaveTVMessages(ByVal _tvMessages As TVMessagesDto) As Boolean
        Return _tvDiplaySystemDAL.SaveTVMessages(_tvMessages)
    End Function
    Public Function GetTVMessages(ByVal mhCode As String) As DataTable
        Return _tvDiplaySystemDAL.GetTVMessages(mhCode)
    End Function
    Public Function GetTVMessageDetails(Optional ByVal TsnSlNo As String = "") As DataTable
        Return _tvDiplaySystemDAL.GetTVMessageDetails(TsnSlNo)
    End Function
    Public Function DeleteTVMessages(ByVal TsnSlNo As String, ByVal MhCode As String, Optional ByVal sUserCode As String = "") As Boolean
        Return _tvDiplaySystemDAL.DeleteTVMessages(TsnSlNo, MhCode, sUserCode)
    End Function
    ''' <summary>
    ''' Takes no arguments and returns the DAL's table directly through the shared instance.
    ''' </summary>
    Public Function GetMultiClinic() As DataTable
        Return _tvDiplaySystemDAL.GetMultiClinic
    End Function
    Public Function GetClinic() As DataTable
        Return _tvDiplaySystemDAL.GetClinic
    End Function
    Public Function GetDisplayDevice(ByVal MhCode As String) As DataTable
        Return _tvDiplaySystemDAL.GetDisplayDevice(MhCode)
    End Function
    Public Function GetDoctorsListByType(ByVal HoCode As String, Optional ByVal SelDocCode As String = "", Optional ByVal SearchVal As String = "") As DataTable
        Return _tvDiplaySystemDAL.GetDoctorsListByType(HoCode, SelDocCode, SearchVal)
    End Function
    Public Function GetDisplayDoctorMapping(ByVal MhCode As String, Optional ByVal TmnSlNo As String = "", Optional ByVal SelRoomCode As String = "") As DataTable
        Return _tvDiplaySystemDAL.GetDisplayDoctorMapping(MhCode, TmnSlNo, SelRoomCode)
    End Function
    ''' <summary>
    ''' With no address given, the DAL is called with an empty string.
    ''' </summary>
    Public Function GetDISPDetails(Optional ByVal IPAddress As String = "") As DataTable
        Dim DAL As New TVDisplaySystemDAL
        Return DAL.GetDISPDetails(IPAddress)
    End Function
    ''' <summary>
    ''' mh_code is passed beside the DTO rather than taken from it.
    ''' </summary>
    Public Function SaveDeviceUserGroupMapping(ByVal _TVDto As TVDeviceUserGroupMappingDto, ByVal mh_code As String) As Boolean
        Return _tvDiplaySystemDAL.SaveDeviceUserGroupMapping(_TVDto, mh_code)
    End Function
    Public Function LoadDisplayDevicesByMhCode(ByVal mhcode As String) As DataTable
        Return _tvDiplaySystemDAL.LoadDisplayDevicesByMhCode(mhcode)
    End Function
    ''' <summary>
    ''' UgCode defaults to 0 when no group is selected.
    ''' </summary>
    Public Function GetDeviceUserGroupMapping(ByVal mhCode As String, Optional ByVal UgCode As Integer = 0) As DataTable
        Return _tvDiplaySystemDAL.GetDeviceUserGroupMapping(mhCode, UgCode)
    End Function


    ''' <summary>
    ''' Both dates default to DateTime.MinValue and the six strings to empty; all eight are
    ''' forwarded by position, so their order must match the DAL signature.
    ''' </summary>
    Public Function GetPharmacyDispensingDetl(Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal billno As String = "", Optional ByVal oucode As String = "", Optional ByVal sCallfrom As String = "", Optional ByVal sPtNo As String = "", Optional ByVal sPatientName As String = "", Optional ByVal sStatus As String = "") As DataTable
        Dim tvDiplaySystemDAL As New TVDisplaySystemDAL
        Return tvDiplaySystemDAL.GetPharmacyDispensingDetl(Fromdate, Todate, billno, oucode, sCallfrom, sPtNo, sPatientName, sStatus)
    End Function

    ''' <summary>
    ''' Builds a DAL inside the call; TmnSlNo defaults to empty.
    ''' </summary>
    Public Function GetRoomPharmacyMapping(ByVal MhCode As String, Optional ByVal TmnSlNo As String = "") As DataTable
        Dim tvdisplaybll As New TVDisplaySystemDAL
        Return tvdisplaybll.GetRoomPharmacyMapping(MhCode, TmnSlNo)
    End Function

    Public Function SavePharmacyMapping(ByVal _TVDispRooms As TVDisplayRoomsMappingDto) As Boolean
        Dim tvdisplaybll As New TVDisplaySystemDAL
        Return tvdisplaybll.SavePharmacyMapping(_TVDispRooms)
    End Function

    Public Function DeletePharmacyMapping(ByVal TmnSlNo As String, ByVal MhCode As String, Optional ByVal sUsCode As String = "") As Boolean
        Dim tvdisplaybll As New TVDisplaySystemDAL
        Return tvdisplaybll.DeletePharmacyMapping(TmnSlNo, MhCode, sUsCode)
    End Function

    Public Function GetOutlet(ByVal HoCode As String, Optional ByVal SearchVal As String = "") As DataTable
        Dim tvdisplaybll As New TVDisplaySystemDAL
        Return tvdisplaybll.GetOutlet(HoCode, SearchVal)
    End Function

    Public Function GetPharmacyCounter(ByVal HoCode As String, Optional ByVal SearchVal As String = "") As DataTable

        Dim tvdisplaybll As New TVDisplaySystemDAL
        Return tvdisplaybll.GetPharmacyCounter(HoCode, SearchVal)
    End Function

    Public Function GetTVDispRoomsDetails(ByVal HoCode As String, Optional ByVal CNCode As String = "", Optional ByVal OUCode As String = "") As DataTable
        Dim tvdisplaybll As New TVDisplaySystemDAL
        Return tvdisplaybll.GetTVDispRoomsDetails(HoCode, CNCode, OUCode)
    End Function

    ''' <summary>
    ''' TokenNo and bmcslno default to empty, so only ptno and RoomId are required.
    ''' </summary>
    Public Function TV_SavePatient(ByVal ptno As String, ByVal RoomId As String, Optional ByVal TokenNo As String = "", optional ByVal bmcslno as String = "") As Boolean
        Dim tvdisplaybll As New TVDisplaySystemDAL
        Return tvdisplaybll.TV_SavePatient(ptno, RoomId, TokenNo, bmcslno)
    End Function
    Public Function GetTokenDetails(ByVal TokenType As String, ByVal mh_code As String) As DataTable
        Dim tvauxbll As New TVDisplaySystemDAL
        Return tvauxbll.GetTokenDetails(TokenType, mh_code)
    End Function
    Public Function GetCounterRooms(ByVal mh_code As String, Optional ByVal _User As String = "") As DataTable
        Dim tvauxbll As New TVDisplaySystemDAL
        Return tvauxbll.GetCounterRooms(mh_code, _User)
    End Function
    ''' <summary>
    ''' The default room comes back as a Long, unlike the String room codes taken by other counter
    ''' methods.
    ''' </summary>
    Public Function GetDefaultCounterRoom(Optional ByVal _User As String = "") As Long
        Dim tvauxbll As New TVDisplaySystemDAL
        Return tvauxbll.GetDefaultCounterRoom(_User)
    End Function
    ''' <summary>
    ''' Every argument is optional and defaults to empty, so the DAL receives three empty strings
    ''' when none are given.
    ''' </summary>
    Public Function SetOrResetDefaultCounter(Optional ByVal _User As String = "", Optional ByVal _Type As String = "", Optional ByVal _Room As String = "") As Boolean
        Dim tvauxbll As New TVDisplaySystemDAL
        Return tvauxbll.SetOrResetDefaultCounter(_User, _Type, _Room)
    End Function

    ''' <summary>
    ''' sType defaults to "OPR", not to an empty string as most other optional filters here do.
    ''' </summary>
    Public Function GetOPCounterRooms(ByVal mh_code As String, Optional ByVal _User As String = "", Optional ByVal sType As String = "OPR") As DataTable
        Dim tvauxbll As New TVDisplaySystemDAL
        Return tvauxbll.GetOPCounterRooms(mh_code, _User, sType)
    End Function
    Public Function GetOpTokenRoomMapping(ByVal MhCode As String, Optional ByVal TmnSlNo As String = "", Optional ByVal CNCODE As String = "") As DataTable
        Return _tvDiplaySystemDAL.GetOpTokenRoomMapping(MhCode, TmnSlNo, CNCODE)
    End Function
    ''' <summary>
    ''' Returns the DAL's Integer, and InsertToken takes a token number of the same type; each call
    ''' builds its own DAL, so nothing is carried between the two.
    ''' </summary>
    Public Function getNextToken(ByVal tknType As String, ByVal mh_code As String, Optional ByVal tknGenType As String = "") As Integer
        Dim tvdispdll As New TVDisplaySystemDAL
        Return tvdispdll.getNextToken(tknType, mh_code, tknGenType)
    End Function
    Public Function InsertToken(ByVal tknType As String, ByVal tknNo As Integer, ByVal mh_code As String) As Boolean
        Dim tvdispdll As New TVDisplaySystemDAL
        Return tvdispdll.InsertToken(tknType, tknNo, mh_code)
    End Function

    Public Function GetLabRoomMapping(ByVal MhCode As String, Optional ByVal TmnSlNo As String = "") As DataTable
        Return _tvDiplaySystemDAL.GetLabRoomMapping(MhCode, TmnSlNo)
    End Function
    Public Function GetLabOutlet(ByVal MhCode As String) As DataTable
        Return _tvDiplaySystemDAL.GetLabOutlet(MhCode)
    End Function
    Public Function CheckMapping(ByVal MhCode As String) As DataTable
        Return _tvDiplaySystemDAL.CheckMapping(MhCode)
    End Function
    ''' <summary>
    ''' TokenCall is an Integer, while the token serial and room are strings.
    ''' </summary>
    Public Function SaveCallToken(ByVal TokenSlno As String, ByVal TokenCall As Integer, Optional ByVal tokenType As String = "", Optional ByVal _Room As String = "") As Boolean
        Dim tvauxbll As New TVDisplaySystemDAL
        Return tvauxbll.SaveCallToken(TokenSlno, TokenCall, tokenType, _Room)
    End Function
    ''' <summary>
    ''' Only the token serial is needed to record an arrival.
    ''' </summary>
    Public Function UpdateArrival(ByVal TokenSlno As String) As Boolean
        Dim tvauxbll As New TVDisplaySystemDAL
        Return tvauxbll.UpdateArrival(TokenSlno)
    End Function
    ''' <summary>
    ''' The skip reason text is forwarded with the token serial.
    ''' </summary>
    Public Function UpdateSkip(ByVal TokenSlno As String, ByVal SkipReason As String) As Boolean
        Dim tvauxbll As New TVDisplaySystemDAL
        Return tvauxbll.UpdateSkip(TokenSlno, SkipReason)
    End Function
    Public Function GetTVDispRoomsDetailsForOPCall(ByVal HoCode As String, Optional ByVal _Room As String = "") As DataTable
        Dim tvdisplaybll As New TVDisplaySystemDAL
        Return tvdisplaybll.GetTVDispRoomsDetailsForOPCall(HoCode, _Room)
    End Function
    Public Function GetOPCallsDisplay(ByVal HoCode As String, Optional ByVal dispSlno As String = "") As DataTable
        Dim tvdisplaybll As New TVDisplaySystemDAL
        Return tvdisplaybll.GetOPCallsDisplay(HoCode, dispSlno)
    End Function
    Public Function GetOPcounters(ByVal HoCode As String) As DataTable
        Dim tvdisplaybll As New TVDisplaySystemDAL
        Return tvdisplaybll.GetOPcounters(HoCode)
    End Function

    ''' <summary>
    ''' Only bmslno is required; the other three default to empty.
    ''' </summary>
    Public Function TV_SaveDataBill(ByVal bmslno As String, Optional ByVal ptno As String = "", Optional ByVal usercode As String = "", Optional ByVal mhcode As String = "") As Boolean
        Dim tvdisplaybll As New TVDisplaySystemDAL
        Return tvdisplaybll.TV_SaveDataBill(bmslno, ptno, usercode, mhcode)
    End Function

    Public Function GetOutletforDispensing(Optional ByVal SearchVal As String = "") As DataTable
        Dim tvdisplaybll As New TVDisplaySystemDAL
        Return tvdisplaybll.GetOutletforDispensing(SearchVal)
    End Function
    Public Function LoadTVMessagesVideo(Optional ByVal msg As String = "", Optional ByVal tdnslno As String = "") As DataTable
    Dim tvDiplaySystemDAL As New TVDisplaySystemDAL
        Return tvDiplaySystemDAL.LoadTVMessagesVideo(msg, tdnslno)
    End Function


    ''' <summary>
    ''' sThCode defaults to empty and is forwarded with HoCode.
    ''' </summary>
    Public Function DisplayTheatreStatus_TV(ByVal HoCode As String, Optional ByVal sThCode As String = "") As DataTable
        Dim TvDispBll As New TVDisplaySystemDAL
        Return TvDispBll.DisplayTheatreStatus_TV(HoCode, sThCode)
    End Function
    Public Function GetAllPharmacy() As DataTable
        Dim tvdisplaybll As New TVDisplaySystemDAL
        Return tvdisplaybll.GetAllPharmacy()
    End Function

    ''' <summary>
    ''' The numbering here is keyed by oucode rather than mh_code as in getNextToken, and
    ''' InsertPBToken below takes the same key.
    ''' </summary>
    Public Function getNextPBToken(ByVal tknType As String,ByVal oucode as String) As Integer
        Dim tvdispdll As New TVDisplaySystemDAL
        Return tvdispdll.getNextPBToken(tknType,oucode)
    End Function
    Public Function InsertPBToken(ByVal tknType As String, ByVal tknNo As Integer, ByVal oucode As String) As Boolean
        Dim tvdispdll As New TVDisplaySystemDAL
        Return tvdispdll.InsertPBToken(tknType, tknNo, oucode)
    End Function

    ''' <summary>
    ''' Both arguments are required and forwarded unchanged.
    ''' </summary>
    Public Function GetTvRooms(ByVal sDisplayType as String,Byval oucode as String) as DataTable
    Dim tvauxbll as New TVDisplaySystemDAL
        Return tvauxbll.GetTvRooms(sDisplayType,oucode)
        End function

    ''' <summary>
    ''' All three arguments are required, including the visit date vsd_date.
    ''' </summary>
    Public Function LoadBkslno(ByVal pt_no As String, ByVal do_code As String, ByVal vsd_date As Date) As DataTable
        Dim tvauxbll As New TVDisplaySystemDAL
        Return tvauxbll.LoadBkslno(pt_no,do_code,vsd_date)
        End function
End Class
