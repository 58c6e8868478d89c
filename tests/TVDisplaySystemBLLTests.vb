' Checks the TV display set-up. Rooms are saved with serials and a log row, and are listed by
' display name with the hospital's name; the search list drops inactive rooms, and a second room
' with the same description is found. Each kind of room mapping is saved and listed. A patient
' call is shown with the counter and outlet taken from the room mapping, and the theatre board
' shows initials. Every test calls StartPage first, and most call PutHospital to empty the rooms
' and log and add hospital 01.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' TVDisplaySystemBLL.SaveTVConsultingRooms: a TV calling room of the hospital is written
''' (TVPATCALLROOMS, next TRN_SLNO, logged in APPLOG) and GetTVConsultingRooms lists the rooms by
''' display name with the hospital's name; the pickers' list leaves inactive rooms out, and
''' DuplicateTVConsultingRooms finds another room of the same description.
''' DisplayTheatreStatus_TV shows today's theatre patients by their initials.
''' </summary>
Public Class TVDisplaySystemBLLTests

    ''' <summary>
    ''' Every room built here belongs to hospital 01, has type OPR and is saved by ADMN.
    ''' </summary>
    Private Function Room(ByVal desc As String, ByVal display As String, ByVal status As Char) As TVConsultingRooms
        Return New TVConsultingRooms With {.MhCode = "01", .TrcDesc = desc, .TrcDisplayName = display, .TrcStatus = status, .UserCode = "ADMN", .TrcType = "OPR"}
    End Function

    ''' <summary>
    ''' Resets the rooms, hospitals and log, then adds hospital 01, whose name the room list joins
    ''' in.
    ''' </summary>
    Private Sub PutHospital()
        TestDb.Empty("tvpatcallrooms", "multihospital", "applog")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc) VALUES ('01', 'CITY HOSPITAL')")
    End Sub

    <Fact>
    Public Sub RoomsAreWrittenAndListed()
        TestDb.StartPage()
        PutHospital()
        ' The active room is saved first but has the later display name, so list order and save
        ' order differ.
        Dim first = Room("ENT CONSULTING", "ROOM 2", "Y"c)
        Dim second = Room("EYE CONSULTING", "ROOM 1", "N"c)

        Assert.True(New TVDisplaySystemBLL().SaveTVConsultingRooms(first))
        Assert.True(New TVDisplaySystemBLL().SaveTVConsultingRooms(second))
        Dim found As DataTable = New TVDisplaySystemBLL().GetTVConsultingRooms("01")
        Dim active As DataTable = New TVDisplaySystemBLL().GetTVConsultingRoomsforSearch("01")

        ' Each save writes its new serial back to TrnSlNo: 1, then 2.
        Assert.Equal(1.0, first.TrnSlNo)
        Assert.Equal(2.0, second.TrnSlNo)
        ' EYE comes first because its display name, ROOM 1, sorts before ROOM 2.
        Assert.Equal({"EYE CONSULTING", "ENT CONSULTING"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TRC_DESC"))).ToArray())
        Assert.Equal("CITY HOSPITAL", found.Rows(0)("MHC_DESC"))
        Assert.Equal("N", found.Rows(0)("TRC_STATUS"))
        Assert.Equal("OPR", found.Rows(0)("TRC_TYPE"))
        ' Only the room with status Y appears in the search list.
        Assert.Equal({"ENT CONSULTING"}, active.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TRC_DESC"))).ToArray())
        ' One log row is written for each of the two saves.
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM applog WHERE apc_module = 'TV' AND apc_type = 'TV ROOM'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub OutletsAndCountersAreFoundByLowerCaseText()
        TestDb.StartPage()
        TestDb.Empty("outlet", "pharmacy", "phcounter")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc, ouc_status, ouc_mhcode) VALUES ('OU1', 'MAIN PHARMACY', 'Y', '01')")
        TestDb.Exec("INSERT INTO pharmacy (ou_code) VALUES ('OU1')")
        TestDb.Exec("INSERT INTO phcounter (pc_cntrcode, pcc_desc, pcc_status, pcc_mhcode) VALUES ('C1', 'COUNTER ONE', 'Y', '01')")
        Dim tv As New TVDisplaySystemBLL

        ' Lower-case search text matches the upper-case descriptions, so both lookups ignore case.
        Assert.Equal("OU1", tv.GetOutlet("01", "main").Rows.Cast(Of DataRow).Single()("OU_CODE"))
        ' The counter code, stored in pc_cntrcode, comes back under CN_CODE.
        Assert.Equal("C1", tv.GetPharmacyCounter("01", "counter").Rows.Cast(Of DataRow).Single()("CN_CODE"))
    End Sub

    <Fact>
    Public Sub AnotherRoomOfTheSameDescriptionIsFound()
        TestDb.StartPage()
        PutHospital()
        Dim saved = Room("ENT CONSULTING", "ROOM 2", "Y"c)
        Call New TVDisplaySystemBLL().SaveTVConsultingRooms(saved)

        ' A new room whose description differs only in case and surrounding spaces counts as one
        ' duplicate.
        Assert.Equal(1, New TVDisplaySystemBLL().DuplicateTVConsultingRooms(Room(" ent consulting ", "ROOM 9", "Y"c), "01"))
        ' The saved room carries serial 1 back from its save and is not counted against itself.
        Assert.Equal(0, New TVDisplaySystemBLL().DuplicateTVConsultingRooms(saved, "01"))
    End Sub

    <Fact>
    Public Sub MappingsAreSavedAndListedByTheirKind()
        TestDb.StartPage()
        PutHospital()
        TestDb.Empty("tvdisproommapping", "doctor", "salutation", "outlet", "equipments", "opcounter")
        ' Three rooms with serials 1 to 3 give each kind of mapping its own room.
        TestDb.Exec("INSERT INTO tvpatcallrooms (trn_slno, mh_code, trc_desc, trc_displayname) VALUES (1, '01', 'ENT', 'ROOM 1'), (2, '01', 'LAB', 'ROOM 2'), (3, '01', 'RECEPTION', 'COUNTER 3')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('LB1', 'MAIN LAB')")
        TestDb.Exec("INSERT INTO opcounter (cn_code, cnc_desc) VALUES ('C1', 'FRONT DESK')")
        Dim bll As New TVDisplaySystemBLL
        Dim doctorRoom As New TVDisplayRoomsMappingDto With {.MhCode = "01", .TrnSlNo = 1, .DoCode = "D001", .UserCode = "ADMN"}

        Assert.True(bll.SaveDisplayRoomMapping(doctorRoom, "DOC"))
        Assert.True(bll.SaveDisplayRoomMapping(New TVDisplayRoomsMappingDto With {.MhCode = "01", .TrnSlNo = 2, .LBOutlet = "LB1", .UserCode = "ADMN"}, "LAB"))
        Assert.True(bll.SaveDisplayRoomMapping(New TVDisplayRoomsMappingDto With {.MhCode = "01", .TrnSlNo = 3, .CnCode = "C1", .OPTYPE = "NR", .UserCode = "ADMN"}, "OP"))
        ' The doctor's mapping is saved again with room 2; the list below shows ROOM 2 twice and
        ' no ROOM 1, so the mapping moved instead of being added.
        doctorRoom.TrnSlNo = 2
        Assert.True(bll.SaveDisplayRoomMapping(doctorRoom, "DOC"))

        Dim all As DataTable = bll.GetDisplayRoomMapping("01")
        Assert.Equal({"COUNTER 3", "ROOM 2", "ROOM 2"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TRC_DISPLAYNAME"))).ToArray())
        Dim doctors As DataTable = bll.GetDisplayDoctorMapping("01")
        ' The moved doctor mapping keeps serial 1, so the second save updated the first row.
        Assert.Equal(1D, CDec(doctors.Rows.Cast(Of DataRow).Single()("TMN_SLNO")))
        Assert.Equal("ROOM 2", doctors.Rows(0)("TRC_DISPLAYNAME"))
        ' The name comes back as Dr. with initial capitals although the salutation table is empty.
        Assert.Equal("Dr. Anil Kumar", doctors.Rows(0)("DOC_NAME"))
        Dim labs As DataTable = bll.GetLabRoomMapping("01")
        Assert.Equal("MAIN LAB", labs.Rows.Cast(Of DataRow).Single()("laboutlet"))
        Dim counters As DataTable = bll.GetOpTokenRoomMapping("01")
        Assert.Equal("FRONT DESK", counters.Rows.Cast(Of DataRow).Single()("CNC_DESC"))
        ' The NR type given on the save is listed as New Registration.
        Assert.Equal("New Registration", counters.Rows(0)("Type"))
        ' Only the lab mapping save writes a log row of this type.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM applog WHERE apc_type = 'TV LAB ROOM MAPPING'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DisplayRoomsAreThoseOfTheHospital()
        TestDb.StartPage()
        PutHospital()
        TestDb.Empty("tvdisproommapping", "equipments")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc) VALUES ('02', 'TOWN CLINIC')")
        ' Room 2 belongs to hospital 02, and its mapping below must not appear in hospital 01's
        ' lists.
        TestDb.Exec("INSERT INTO tvpatcallrooms (trn_slno, mh_code, trc_desc, trc_displayname) VALUES (1, '01', 'X-RAY', 'ROOM 1'), (2, '02', 'SCAN', 'ROOM 2')")
        TestDb.Exec("INSERT INTO equipments (eq_code, eq_name) VALUES ('E1', 'X-RAY UNIT')")
        TestDb.Exec("INSERT INTO tvdisproommapping (tmn_slno, trn_slno, mh_code, eq_code) VALUES (1, 1, '01', 'E1'), (2, 2, '02', 'E1')")

        Dim rooms As DataTable = New TVDisplaySystemBLL().GetDisplayRoom("01")

        Assert.Equal({"ROOM 1"}, rooms.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TRC_DISPLAYNAME"))).ToArray())
        ' Only mapping 1, which belongs to hospital 01, is returned for OP calls.
        Assert.Equal({1D}, New TVDisplaySystemBLL().GetTVDispRoomsDetailsForOPCall("01").Rows.Cast(Of DataRow).Select(Function(r) CDec(r("TMN_SLNO"))).ToArray())
    End Sub

    <Fact>
    Public Sub DeletedRoomLeavesTheList()
        TestDb.StartPage()
        PutHospital()
        TestDb.Exec("INSERT INTO tvpatcallrooms (trn_slno, mh_code, trc_desc, trc_displayname) VALUES (1, '01', 'ENT', 'ROOM 1'), (2, '01', 'EYE', 'ROOM 2')")

        ' Deleting takes the room serial as text along with the hospital and the user, and the
        ' user is recorded in the log.
        Assert.True(New TVDisplaySystemBLL().DeleteTVConsultingRooms("1", "01", "ADMN"))

        Assert.Equal({"EYE"}, New TVDisplaySystemBLL().GetTVConsultingRooms("01").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TRC_DESC"))).ToArray())
        Assert.Equal("ADMN", TestDb.Rows("SELECT us_code FROM applog WHERE apc_action = 'D' AND apc_docno = '1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CalledPatientIsShownOnTheRoomsDisplay()
        TestDb.StartPage()
        PutHospital()
        TestDb.Empty("tvpatcalling", "tvdisplaydevice", "tvdisplaydeviceroommapping", "tvdisproommapping", "patient", "salutation", "doctor", "phcounter", "outlet")
        TestDb.Exec("INSERT INTO tvpatcallrooms (trn_slno, mh_code, trc_desc, trc_displayname) VALUES (3, '01', 'PHARMACY', 'COUNTER 3')")
        TestDb.Exec("INSERT INTO tvdisproommapping (tmn_slno, trn_slno, mh_code, cn_code, ou_code) VALUES (1, 3, '01', 'PC1', 'PH1')")
        TestDb.Exec("INSERT INTO tvdisplaydevice (tdn_slno, mh_code, tdc_status, tdc_desc) VALUES (1, '01', 'Y', 'PHARMACY TV')")
        TestDb.Exec("INSERT INTO tvdisplaydeviceroommapping (tdn_slno, trn_slno) VALUES (1, 3)")
        TestDb.Exec("INSERT INTO phcounter (pc_cntrcode, pcc_desc) VALUES ('PC1', 'COUNTER ONE')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('PH1', 'MAIN PHARMACY')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code, ptc_sex, ptn_yearage) VALUES ('P0001', 'JOHN MATHEW', 'MR', 'M', 40)")
        ' An earlier call (serial 7, another patient) is already shown on room 3 with status Y.
        TestDb.Exec("INSERT INTO tvpatcalling (pcn_slno, trn_slno, pt_no, pcc_status, pcd_calltime) VALUES (7, 3, 'P0002', 'Y', $1)", Now)

        ' The fourth argument, 41, comes back as the bill number of the call.
        Assert.True(New TVDisplaySystemBLL().TV_SavePatient("P0001", "3", "14", "41"))
        ' An unknown patient number makes the save return False and shows nothing.
        Assert.False(New TVDisplaySystemBLL().TV_SavePatient("P9999", "3", "15", "42"))

        Dim shown As DataTable = New TVDisplaySystemBLL().LoadTokensinTV("01")
        ' Single proves that only the new call is shown; the earlier one is no longer active and
        ' the failed call added nothing.
        Dim call1 = shown.Rows.Cast(Of DataRow).Single()
        ' The new call's serial is one more than the existing 7.
        Assert.Equal(8D, CDec(call1("PCN_SLNO")))
        Assert.Equal("Mr. JOHN MATHEW", call1("PCC_PATIENTNAME"))
        ' Sex M and year age 40 become Male 40 Y.
        Assert.Equal("Male 40 Y", call1("PCC_PGENDERAGE"))
        Assert.Equal("PB", call1("PCC_TYPE"))
        Assert.Equal("41", CStr(call1("PCC_BILLNO")))
        ' Room 3's mapping leads to counter PC1 and outlet PH1, whose names are shown.
        Assert.Equal("COUNTER ONE", call1("COUNTERNAME"))
        Assert.Equal("MAIN PHARMACY", call1("OutletName"))
        ' The new call on room 3 set the earlier call's status to N.
        Assert.Equal("N", TestDb.Rows("SELECT pcc_status FROM tvpatcalling WHERE pcn_slno = 7").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub TheatreBoardShowsTodaysPatientsByInitials()
        TestDb.StartPage()
        TestDb.Empty("theatbook", "patient", "thdisplaystatus", "theatre")
        ' Three bookings fall today for hospital 01, two of them for patient P1.
        TestDb.Exec("INSERT INTO theatbook (tb_slno, pt_no, th_code, td_code, tbc_mhcode, tbd_edddate) VALUES " &
                    "('1', 'P1', 'TH1', 'IN', '01', $1), ('2', 'P2', 'TH1', 'IN', '01', $2), ('3', 'P1', 'TH1', 'OUT', '01', $1)", Date.Today.AddHours(8), Date.Today.AddHours(9))
        ' P1 has name parts, while P2 has only a lower-case full name and nulls in its parts.
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, firstname, middlename, lastname) VALUES ('P1', 'JOHN PAUL SMITH', 'John', 'Paul', 'Smith'), ('P2', 'anne marie lee', NULL, NULL, NULL)")
        TestDb.Exec("INSERT INTO thdisplaystatus (td_code, tdc_desc) VALUES ('IN', 'IN SURGERY'), ('OUT', 'out')")
        TestDb.Exec("INSERT INTO theatre (th_code, thc_desc) VALUES ('TH1', 'MAIN THEATRE')")

        Dim board As DataTable = New TVDisplaySystemBLL().DisplayTheatreStatus_TV("01")

        ' Three bookings give two board rows, and P2's initials come out in capitals from its full
        ' name.
        Assert.Equal({"AML", "JPS"}, board.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SHORTNAME"))).ToArray())
    End Sub

End Class
