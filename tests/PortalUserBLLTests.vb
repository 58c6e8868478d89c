' Tests PortalUserBLL across account registration and login, appointment booking and payment,
' feedback and API logging, numbering of portal records, portal listings and patient validation.
' Each test empties the tables its calls read, so new serials follow from seeded maxima: user 3
' gives 4, feedback 6 gives 7, and log 40 gives the text 41. Serials built from the year, hospital
' code 01 and a six-digit counter start at 000001 in an empty table. Two tests hold an insert open
' on a second Npgsql connection and commit it 1.5 seconds later, while the call under test runs.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PortalUserBLL.RegisterUser opens a patient-portal account (PORTALUSER, inactive, with the
''' patient linked in PORTALPATIENTS) and hands back its activation id; ActivateUser switches it on,
''' after which ValidateUser logs the user in and GetLinkedPatients lists the linked patient.
''' SavePackageBooking books a health package under the next PORTALPACKAGEBOOKINGS serial
''' (GEN_PACKAGEBOOK_SLNO).
''' UpdateInsurance keeps a portal patient's insurance (GetInsuranceDetails lists it);
''' getfreeslotavailability offers the first free run of a doctor's appointment slots.
''' GetNotificationListForAPI lists the notifications of the listed patients linked to the user.
''' </summary>
Public Class PortalUserBLLTests

    ''' <summary>
    ''' Builds a fresh account on each call, so a test can change one field without touching the
    ''' next registration.
    ''' </summary>
    Private Function Account() As PortalUserDto
        Return New PortalUserDto With {.UserName = "anna.joseph", .Password = "Secret12", .DisplayName = "ANNA JOSEPH", .Mobile = "9847000002",
                                       .EMail = "anna@example.com", .PatientNo = "P0001", .civilcardno = "", .IsNewPatient = False}
    End Function

    ''' <summary>
    ''' Seeds user 3 with an e-mail address that the refusal test reuses, and one patient with a
    ''' salutation for the linked-patient name.
    ''' </summary>
    Private Sub PutTables()
        TestDb.Empty("portaluser", "portalpatients", "patient", "salutation", "relation", "portalinsurance")
        TestDb.Exec("INSERT INTO portaluser (pun_slno, puc_name, puc_email, pun_active) VALUES (3, 'OLDUSER', 'old@example.com', 1)")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code, ptc_mobile) VALUES ('P0001', 'ANNA JOSEPH', 'MS', '9847000002')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MS', 'MS.')")
    End Sub

    <Fact>
    Public Sub RegisteredUserActivatesLogsInAndSeesTheLinkedPatient()
        TestDb.StartPage()
        PutTables()

        ' RegisterUser returns the stored account with its new number and activation id; the
        ' account cannot log in until ActivateUser has run.
        Dim registered As PortalUserDto = New PortalUserBLL().RegisterUser(Account())
        Dim activated = New PortalUserBLL().ActivateUser(registered.ActivationId)
        ' The name and password are typed in other letter cases than at registration, and login
        ' still succeeds.
        Dim user As PortalUserDto = New PortalUserBLL().ValidateUser("Anna.Joseph", "secret12")
        Dim linked As DataTable = New PortalUserBLL().GetLinkedPatients(user.PunCode)

        Assert.Equal(4L, registered.PunCode)
        Assert.True(activated)
        Assert.Equal(4L, user.PunCode)
        ' The user name is stored in capitals.
        Assert.Equal("ANNA.JOSEPH", user.UserName)
        Assert.Equal("ANNA JOSEPH", user.DisplayName)
        Assert.Equal("P0001", user.PatientNo)
        Assert.Equal(1, linked.Rows.Count)
        ' The linked patient's name is the salutation alias followed by the patient name, both
        ' title-cased.
        Assert.Equal("Ms. Anna Joseph", linked.Rows(0)("PATIENTNAME"))
        Assert.Equal("9847000002", linked.Rows(0)("PTC_MOBILE"))
    End Sub

    <Fact>
    Public Sub PortalBookingOfATakenSlotIsRefused()
        TestDb.StartPage()
        TestDb.Empty("users", "advbookblck", "appblock")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'SUPERVISOR')")
        Dim day = Date.Today.AddDays(1)
        ' An existing booking holds the same hospital, doctor, session, token 1 and 10:00 time on
        ' tomorrow's date.
        TestDb.Exec("INSERT INTO advbookblck (bk_slno, lh_code, pt_no, do_code, cs_code, don_token, ptd_date, ptd_datetime, ptd_todatetime, adc_cancel, ptc_standby) VALUES (1, '01', 'P0001', 'D001', 'MOR', 1, $1, $2, $2, 'N', 'N')", day, day.AddHours(10))
        Dim booking As New PortalNewPatientDTO With {.UserCode = "ADMN", .ApBk_LocalHospitalCode = "01", .ApBk_AppHospitalCode = "01", .ApBk_DoctorCode = "D001", .ApBk_SessionCode = "MOR",
            .ApBk_AppToken = 1, .ApBk_AppDate = day, .ApBk_AppFrom = day.AddHours(10), .ApBk_AppTo = day.AddHours(10), .ApBk_AppStandBy = "N", .ApBk_PtNo = "P0002", .PtName = "JOHN MATHEW"}

        ' The clash is reported by throwing a plain Exception rather than through a return value,
        ' and no row is inserted.
        Dim refused = Assert.Throws(Of Exception)(Function() New PortalUserBLL().Create(booking))

        Assert.Equal("Appointment is already Existing/Overlapping with another slot.  Please try Again", refused.Message)
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM advbookblck").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub BookingHistoryKeepsBookingsWithoutAPatientRow()
        TestDb.StartPage()
        TestDb.Empty("advbookblck", "portalpatients", "patient", "salutation", "doctor", "multihospital")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' User 7 has member 1 linked to patient P0009 and member 2 with no patient number.
        TestDb.Exec("INSERT INTO portalpatients (pun_slno, pt_no, ppn_memberslno, ppn_active) VALUES (7, 'P0009', 1, 1), (7, NULL, 2, 1)")
        Dim day = Date.Today.AddDays(1)
        ' The first booking has a patient number but no PATIENT row and no portal user. The second
        ' has no patient number but carries user 7 and member 2. Names therefore come from each
        ' booking's own name and salutation.
        TestDb.Exec("INSERT INTO advbookblck (bk_slno, lh_code, pt_no, pun_slno, ppn_memberslno, do_code, sa_code, ptc_name, don_token, ptd_date, ptd_datetime, ptd_todatetime) VALUES " &
                    "(1, '01', 'P0009', NULL, NULL, 'D001', 'MR', 'JOHN MATHEW', 1, $1, $2, $2), (2, '01', NULL, 7, 2, 'D001', 'MR', 'JOSEPH MATHEW', 2, $1, $3, $3)", day, day.AddHours(10), day.AddHours(11))
        Dim bll As New PortalUserBLL

        ' The filter argument is All, a patient number, or M followed by a member serial.
        Dim all As DataTable = bll.GetAppointmentHistory(Date.Today, 0, 7, "All", True)
        Dim patient As DataTable = bll.GetAppointmentHistory(Date.Today, 0, 7, "P0009", True)
        Dim member As DataTable = bll.GetAppointmentHistory(Date.Today, 0, 7, "M2", True)

        Assert.Equal({"Mr. John Mathew", "Mr. Joseph Mathew"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PATIENTNAME"))).OrderBy(Function(n) n).ToArray())
        ' The patient filter finds the booking by its patient number even though the booking
        ' carries no portal user.
        Assert.Equal("Mr. John Mathew", patient.Rows.Cast(Of DataRow).Single()("PATIENTNAME"))
        ' M2 finds the booking stored under member 2.
        Assert.Equal("Mr. Joseph Mathew", member.Rows.Cast(Of DataRow).Single()("PATIENTNAME"))
    End Sub

    <Fact>
    Public Sub AttachmentFoldersAreAllOfferedWhenNoneIsSelected()
        TestDb.StartPage()
        TestDb.Empty("phycategorymast")
        TestDb.Exec("INSERT INTO phycategorymast (phy_slno, phy_desc, phy_status) VALUES (1, 'SCAN REPORTS', 'Y'), (2, 'DISCHARGE SUMMARY', 'Y'), (3, 'OLD FILES', 'N')")

        ' With nothing selected, only the active folders come back; OLD FILES, with status N, is
        ' left out.
        Dim offered As DataTable = New PortalUserBLL().GetFileNames("", "")

        Assert.Equal({"DISCHARGE SUMMARY", "SCAN REPORTS"}, offered.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PHY_DESC"))).OrderBy(Function(n) n).ToArray())
    End Sub

    <Fact>
    Public Sub AccountIsRefusedForATakenEmailAndLoginWaitsForActivation()
        TestDb.StartPage()
        PutTables()
        Dim taken = Account()
        taken.EMail = "old@example.com"

        ' A taken e-mail is refused with this text rather than an exception, and no user row is
        ' added.
        Assert.Equal("Email Id already Exists.", New PortalUserBLL().RegisterUser(taken))
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM portaluser").Rows(0)(0))

        Call New PortalUserBLL().RegisterUser(Account())
        ' The second registration succeeds but the account is inactive, so login throws with this
        ' message.
        Dim refused = Assert.Throws(Of Exception)(Function() New PortalUserBLL().ValidateUser("anna.joseph", "Secret12"))
        Assert.Equal("Invalid User Name / Mobile Number", refused.Message)
    End Sub

    <Fact>
    Public Sub PaidAppointmentIsConfirmedWithItsReceipt()
        TestDb.StartPage()
        TestDb.Empty("advbookblck", "onlinepayments", "receiptmast", "receiptdetl", "patient", "hospital")
        ' Both bookings start cancelled and unconfirmed, and only 15 has a matching payment record
        ' under key K1.
        TestDb.Exec("INSERT INTO advbookblck (bk_slno, lh_code, pt_no, do_code, ptd_date, adc_cancel, ptc_confirm) VALUES (15, '01', 'P0001', 'D001', $1, 'Y', 'N'), (16, '01', 'P0002', 'D001', $1, 'Y', 'N')", New Date(2024, 3, 5))
        TestDb.Exec("INSERT INTO onlinepayments (opc_transactionid, opc_key, opc_transtype) VALUES ('15', 'K1', 'APP')")
        Dim booking As New PortalAppointmnetDTO With {.BkSlno = "15", .ADCCANCEL = "N", .ADCCONSULTFEE = "Y", .RefNumber = "ORD-9", .OpcKey = "K1", .MultiHospitalCode = "01", .UserCode = "PORTAL"}
        Dim receipt As New PortalReceiptMastDTO With {.Blcode = "OP", .RpcCACR = "C", .RpcType = "O", .RpcEnt = "V", .RPCPATIENT = "N", .PtNo = "P0001", .Ptname = "ANNA JOSEPH",
            .DO_CODE = "D001", .RPMGROAMT = 500, .RPNNETAMT = 500, .RPNCARD = 500,
            .LstDetlDto = New List(Of PortalReceiptDetlDTO) From {New PortalReceiptDetlDTO With {.RPC_CNT = "001", .RPC_CACR = "C", .RPC_CODE = "CN", .PD_CODE = "CON1", .RPN_GROAMT = 500, .RPN_NETAMT = 500}}}

        ' Status S confirms the paid booking and writes the receipt; the call fills receipt.RpNo
        ' and receipt.RpcSlno, which the later assertions compare against.
        Assert.True(CBool(New PortalUserBLL().UpdateAppointmentStatus(booking, receipt, "S")))

        ' The date is passed as day/month/year text.
        Dim paid As DataTable = New PortalUserBLL().GetReceiptDtl("P0001", "05/03/2024", "D001")
        Assert.Equal(500D, CDec(paid.Rows.Cast(Of DataRow).Single()("RPN_PTPAYABLE")))
        Assert.Equal(receipt.RpNo, CStr(paid.Rows(0)("RP_NO")))
        Dim bookings = TestDb.Rows("SELECT adc_cancel, ptc_confirm, adc_consultfee, adc_pgtransid, opc_key, rpc_slno FROM advbookblck ORDER BY bk_slno").Rows
        ' Booking 15 is uncancelled and confirmed, carries the payment reference and links to the
        ' receipt serial, while booking 16 stays cancelled.
        Assert.Equal("N", bookings(0)("adc_cancel"))
        Assert.Equal("Y", bookings(0)("ptc_confirm"))
        Assert.Equal("ORD-9", bookings(0)("adc_pgtransid"))
        Assert.Equal(receipt.RpcSlno, bookings(0)("rpc_slno"))
        Assert.Equal("Y", bookings(1)("adc_cancel"))
        ' The receipt detail holds the single consultation line of 500.
        Dim line = TestDb.Rows("SELECT rp_no, pd_code, rpn_netamt FROM receiptdetl WHERE rpc_slno = $1", receipt.RpcSlno).Rows.Cast(Of DataRow).Single()
        Assert.Equal("CON1", line("pd_code"))
        Assert.Equal(500D, CDec(line("rpn_netamt")))
    End Sub

    <Fact>
    Public Sub PortalBookingMadeWhileAnotherIsBeingSavedTakesTheNextNumber()
        TestDb.StartPage()
        ' Seeds a hospital, a user in group 1, and menu rows that give group 1 add and edit rights
        ' on the APPOINTMENT ENTRY menu.
        TestDb.Empty("hospital", "users", "webmenu", "submenu", "webrights", "userclinics", "advbookblck", "applog", "appblock")
        TestDb.Exec("INSERT INTO hospital (hoc_name, hoc_centralhospital) VALUES ('GENERAL HOSPITAL', 'N')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, grp_key) VALUES ('ADMN', 'ADMIN', 1)")
        TestDb.Exec("INSERT INTO submenu (cmodule, nmain_menu, submenu_name, entry_report, cmenu_type) VALUES ('WP', '1', 'APPOINTMENTS', 'E', 'PM')")
        TestDb.Exec("INSERT INTO webmenu (cmodule, nmain_menu, nsubmenu_id, cmenu_uniqueid) VALUES ('WP', '1', '1', 'APPOINTMENT ENTRY')")
        TestDb.Exec("INSERT INTO webrights (cmodule, nsubmenu_id, grp_key, nadd, nedit) VALUES ('WP', '1', 1, 1, 1)")
        Dim day = Date.Today.AddDays(1)
        Dim booking As New AppointmentDto With {.UserCode = "ADMN", .ApBk_LocalHospitalCode = "01", .ApBk_AppHospitalCode = "01", .ApBk_DoctorCode = "D001",
            .ApBk_AppMode = HospitalSettingsDto.AppointmentModes.Token, .ApBk_SessionCode = "MOR", .ApBk_AppToken = 1, .ApBk_AppDate = day,
            .ApBk_AppFrom = day.AddHours(10), .ApBk_AppTo = day.AddHours(10), .ApBk_PtSalutationCode = "MR", .ApBk_PtName = "JOHN MATHEW", .ApBk_PtMobile = "9847000001", .ApBk_AppStandBy = "N"}

        ' Another counter is saving booking 1 of the same hospital and commits a moment later.
        Using other As New Npgsql.NpgsqlConnection(System.Configuration.ConfigurationManager.AppSettings("ConnString"))
            other.Open()
            Dim saving = other.BeginTransaction()
            ' The other connection's booking 1 for tomorrow is inserted but not yet committed, so
            ' other transactions cannot see it yet.
            Call New Npgsql.NpgsqlCommand("INSERT INTO advbookblck (bk_slno, lh_code, mh_code, do_code, ptd_date, don_token, adc_cancel) VALUES (1, '01', '01', 'D002', CURRENT_DATE + 1, 1, 'N')", other, saving).ExecuteNonQuery()
            ' The commit runs after 1500 ms, while GenerateCancelledAppointment is still working.
            Dim commitLater = System.Threading.Tasks.Task.Run(Sub()
                                                                  System.Threading.Thread.Sleep(1500)
                                                                  saving.Commit()
                                                              End Sub)
            ' The booking must come out as number 2, after the number held by the pending
            ' transaction.
            Dim booked = New PortalUserBLL().GenerateCancelledAppointment(booking)
            ' Waiting makes sure the commit has run before the connection is disposed and the rows
            ' are read.
            commitLater.Wait()

            Assert.NotNull(booked)
            Assert.Equal(2L, booked.ApBk_SLNO)
        End Using
        ' Both bookings exist: 1 for D002 from the other connection and 2 for D001.
        Assert.Equal({"1 D002", "2 D001"}, TestDb.Rows("SELECT bk_slno || ' ' || do_code FROM advbookblck ORDER BY bk_slno").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub ApiSignUpWhileTheSameEmailIsBeingRegisteredIsRefused()
        TestDb.StartPage()
        PutTables()

        ' The same e-mail is being registered on another connection, committed a moment later.
        Using other As New Npgsql.NpgsqlConnection(System.Configuration.ConfigurationManager.AppSettings("ConnString"))
            other.Open()
            Dim saving = other.BeginTransaction()
            ' User 4 with the same e-mail, inactive, is inserted but not yet committed.
            Call New Npgsql.NpgsqlCommand("INSERT INTO portaluser (pun_slno, puc_name, puc_email, pun_active) VALUES (4, 'ANNA', 'anna@example.com', 0)", other, saving).ExecuteNonQuery()
            Dim commitLater = System.Threading.Tasks.Task.Run(Sub()
                                                                  System.Threading.Thread.Sleep(1500)
                                                                  saving.Commit()
                                                              End Sub)
            ' Sign-up through the API must refuse the e-mail even though the other row only
            ' commits while this call runs.
            Dim registered = New PortalUserBLL().RegisterUserFromAPI(Account())
            commitLater.Wait()

            Assert.Equal("Email Id already Exists.", registered)
        End Using
        ' Only the other connection's row holds this e-mail.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM portaluser WHERE puc_email = 'anna@example.com'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub MobileAppSettingsMakeTheSignUpEmailMandatoryUnlessSetOtherwise()
        TestDb.StartPage()
        TestDb.Empty("mobappsettings")
        ' The row sets no value for the sign-up e-mail flag.
        TestDb.Exec("INSERT INTO mobappsettings (msc_appid, msc_applogintype) VALUES ('PatientApp', 'phoneAuth')")

        Dim settings As DataTable = New PortalUserBLL().GetMobAppSettings()

        ' The unset flag is read back as Y.
        Assert.Equal("Y", settings.Rows.Cast(Of DataRow).Single()("MSC_SIGNUPEMAILMANDATORY"))
    End Sub

    <Fact>
    Public Sub PortalFeedBackAndApiCallsAreWritten()
        TestDb.StartPage()
        TestDb.Empty("pfbmaster", "pfbdetl", "fbgroup", "fbsubgroup", "pfgrouprights", "useremplink", "mobapptransactionlog")
        ' Seeds feedback 6 and log entry 40, so the new serials are 7 and 41.
        TestDb.Exec("INSERT INTO pfbmaster (pfb_slno) VALUES (6)")
        TestDb.Exec("INSERT INTO mobapptransactionlog (slno, apiname) VALUES (40, 'LOGIN')")
        TestDb.Exec("INSERT INTO fbgroup (gr_code, grc_desc) VALUES ('1', 'DOCTOR')")
        TestDb.Exec("INSERT INTO fbsubgroup (gr_code, sg_code, sgc_desc) VALUES ('1', '1', 'CONSULTATION')")
        ' One answer of value 5 under group 1, subgroup 1.
        Dim feedBack As New PFeedBackDto With {.FeedBackType = "O", .PatientNo = "P0001", .FeedBackFormSlNo = 2, .FeedBackFormName = "GENERAL", .Comments = "QUICK SERVICE", .HoCode = "01",
            .FeedBackList = New List(Of PFeedBackDetlDto) From {New PFeedBackDetlDto With {.OptionSlNo = 7, .OptionName = "WAITING TIME", .GroupId = 1, .SubGroupId = 1, .AnswerValue = 5}}}
        Dim apiCall As New MobappTransactionLog With {.APINAME = "BOOKAPPOINTMENT", .DESCRIPTION = "BOOKED 15", .MH_CODE = "01", .ptNo = "P0001", .DeviceName = "PIXEL"}

        Dim saved = New PortalUserBLL().InsertGeneralFeedBack(feedBack)
        ' InsertTransactionLog returns the entry with its new serial as text.
        Dim logged = New PortalUserBLL().InsertTransactionLog(apiCall)

        Assert.Equal(7L, saved.FeedBackSlNo)
        ' The filter is raw SQL appended with its own leading AND, on alias A.
        Dim answers As DataTable = New PFeedBackBLL().GetFeedBack(" AND A.PFB_SLNO = 7")
        Assert.Equal("WAITING TIME", answers.Rows.Cast(Of DataRow).Single()("PFC_OPTION"))
        ' An answer of 5 is shown as the text true in column A5.
        Assert.Equal("true", answers.Rows(0)("A5"))
        Assert.Equal("QUICK SERVICE", answers.Rows(0)("FBC_COMMENT"))
        Assert.Equal("41", logged.SLNO)
        Dim row = TestDb.Rows("SELECT apiname, description, pt_no, devicename, logdate FROM mobapptransactionlog WHERE slno = 41").Rows(0)
        Assert.Equal("BOOKAPPOINTMENT", row("apiname"))
        Assert.Equal("P0001", row("pt_no"))
        Assert.Equal("PIXEL", row("devicename"))
        ' The log date is filled in although the DTO sets none.
        Assert.False(IsDBNull(row("logdate")))
    End Sub

    <Fact>
    Public Sub SignUpWithoutAPatientNumberIsNotRefusedForIt()
        TestDb.StartPage()
        TestDb.Empty("portaluser", "patient")

        ' No patient number is given and both tables are empty, so the check answers NotExisting.
        Assert.Equal("NotExisting", New PortalUserBLL().UserSignUpVerification("9847000005", "new@example.com", "NEW USER", "", "Male", "new.user", "Secret12", "", "", "", "", "", "MR"))
    End Sub

    <Fact>
    Public Sub OtpLookupByMobileAndEmailWithoutUserIdGivesNoOtherPatientsPasscode()
        TestDb.StartPage()
        TestDb.Empty("portaluser", "portalpatients", "salutation")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MS', 'MS.')")
        ' Two active users, each with one portal patient holding its own OTP.
        TestDb.Exec("INSERT INTO portaluser (pun_slno, puc_name, puc_mobile, puc_email, pun_active) VALUES (1, 'ANNA', '9847000002', 'anna@example.com', 1), (2, 'BINU', '9847000009', 'binu@example.com', 1)")
        TestDb.Exec("INSERT INTO portalpatients (pun_slno, ptc_mobile, ptc_email, sa_code, ppc_otp) VALUES (1, '9847000002', 'anna@example.com', 'MS', '111111'), (2, '9847000009', 'binu@example.com', 'MS', '222222')")

        ' With no user id, a matching mobile and e-mail give Nothing rather than the OTP of either
        ' portal patient.
        Assert.Null(New PortalUserBLL().GetUserAndOtp("9847000002", Nothing, "anna@example.com"))
    End Sub

    <Fact>
    Public Sub PackageBookingIsNumbered()
        TestDb.StartPage()
        TestDb.Empty("portalpackagebookings")

        ' No serial is passed: the booking is numbered on save, and True is returned.
        Assert.Equal(True, New PortalUserBLL().SavePackageBooking(New PackageBookingDTO With {.PackageCode = "PK1", .BookDate = Date.Today.AddDays(2), .Ptno = "P1", .PunSlno = "5",
            .Isnewpatient = "Y", .Memberslno = "2", .MultiHospitalCode = "01"}))

        Dim booking = TestDb.Rows("SELECT pbc_slno, pk_code, pbd_bookingdate, ppn_memberslno FROM portalpackagebookings").Rows(0)
        ' The serial is today's year, hospital 01 and counter 000001, because the table is empty.
        Assert.Equal(Date.Today.Year & "01000001", booking("pbc_slno"))
        Assert.Equal(Date.Today.AddDays(2), booking("pbd_bookingdate"))
        ' The member serial, given as the text 2, is stored as a number.
        Assert.Equal(2D, booking("ppn_memberslno"))
    End Sub

    <Fact>
    Public Sub AccountActivationIsReportedOnlyForAMobileNumberThatHasAnAccount()
        TestDb.StartPage()
        TestDb.Empty("portaluser")
        TestDb.Exec("INSERT INTO portaluser (pun_slno, puc_name, puc_mobile, pun_active) VALUES (3, 'ANNA.JOSEPH', '9847000002', 0)")

        ' No account holds this mobile, so False is returned.
        Assert.False(New PortalUserBLL().AccountActivate("9847000009"))
        Assert.True(New PortalUserBLL().AccountActivate("9847000002"))

        Dim user = TestDb.Rows("SELECT pun_active, puc_mobilenoverified FROM portaluser WHERE pun_slno = 3").Rows(0)
        ' The matching account is switched active and its mobile is marked verified.
        Assert.Equal(1D, user("pun_active"))
        Assert.Equal("Y", user("puc_mobilenoverified"))
    End Sub

    <Fact>
    Public Sub LabResultChartListWithoutAChartIdListsThePatientsResults()
        TestDb.StartPage()
        TestDb.Empty("testresult", "prodescription")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('HB', 'HAEMOGLOBIN'), ('GLU', 'GLUCOSE')")
        ' Two of the first patient's results, the later-dated one inserted first, plus one result
        ' of another patient.
        TestDb.Exec("INSERT INTO testresult (pt_no, tsc_pdcodesub, tsc_checked, tsc_normtype, tsn_result, tsd_checkdate) VALUES " &
                    "('P0001', 'GLU', 'Y', 'N', 98, '2024-03-05 09:00'), ('P0001', 'HB', 'Y', 'N', 13.5, '2024-03-01 09:00'), ('P0002', 'HB', 'Y', 'N', 11, '2024-03-02 09:00')")

        ' Empty chart arguments list every result of the patient, oldest check first, and leave
        ' out the other patient's result.
        Dim chart As DataTable = New PortalUserBLL().GetLabResultChartList("P0001", "", "")

        Assert.Equal({"HB 2024-03-01", "GLU 2024-03-05"}, chart.Rows.Cast(Of DataRow).Select(Function(r) r("TSC_PDCODESUB") & " " & r("TSD_CHECKDATE")).ToArray())
    End Sub

    <Fact>
    Public Sub PortalDoctorsAreNumberedOneAfterAnother()
        TestDb.StartPage()
        TestDb.Empty("portalmultidoctor")
        ' An older row for hospital 01 under the serial OLD.
        TestDb.Exec("INSERT INTO portalmultidoctor (pmc_slno, do_code, mh_code) VALUES ('OLD', 'D009', '01')")
        Dim doctors As New List(Of DrMappingSettingsDTO) From {
            New DrMappingSettingsDTO With {.PmcDoCode = "D001", .PmcDocName = "ANIL KUMAR", .MhCode = "01", .PmcStatus = "Y"c, .UsCode = "ADMN"},
            New DrMappingSettingsDTO With {.PmcDoCode = "D002", .PmcDocName = "BINU", .MhCode = "01", .PmcStatus = "Y"c, .UsCode = "ADMN"}}

        ' Hospital 01's doctors are rewritten: the OLD row is gone, and the two doctors take
        ' 000001 and 000002 in list order.
        Assert.True(CBool(New PortalUserBLL().UpdateDoctorDetails(doctors, "01")))
        ' The year of the run followed by hospital code 01.
        Dim y = Date.Now.Year & "01"
        Assert.Equal({y & "000001 D001", y & "000002 D002"}, TestDb.Rows("SELECT pmc_slno || ' ' || do_code FROM portalmultidoctor ORDER BY pmc_slno").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub PortalPatientsInsuranceIsSavedUnderANewSerialAndListed()
        TestDb.StartPage()
        PutTables()
        TestDb.Empty("portalinsurancemast", "portalpolicymast")
        TestDb.Exec("INSERT INTO portalinsurancemast (pi_code, pic_desc) VALUES ('PI1', 'DAMAN')")
        TestDb.Exec("INSERT INTO portalpolicymast (pp_code, pi_code, ppc_desc) VALUES ('PP1', 'PI1', 'BASIC')")
        TestDb.Exec("INSERT INTO portalpatients (pun_slno, pt_no) VALUES (7, 'P0001')")

        ' An empty Slno asks for a new insurance record.
        Assert.True(New PortalUserBLL().UpdateInsurance(New PortalInsuranceDto With {.Slno = "", .PPC_CODE = "PP1", .PIC_CODE = "PI1", .punslno = "7", .US_CODE = "ADMN"}))

        Dim listed As DataTable = New PortalUserBLL().GetInsuranceDetails("7")
        ' The new serial is the year, 01 and 000001.
        Dim slno = Date.Now.Year & "01000001"
        ' Descriptions come back title-cased.
        Assert.Equal({slno, "Daman", "Basic"}, {listed.Rows(0)("PIC_SLNO"), listed.Rows(0)("PIC_DESC"), listed.Rows(0)("PPC_DESC")})
        ' User 7's portal patient now points to the new insurance serial.
        Assert.Equal(slno, TestDb.Rows("SELECT pic_slno FROM portalpatients WHERE pun_slno = 7").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub PartlyPaidDischargeBillStaysAmongThePendingPayments()
        TestDb.StartPage()
        PutTables()
        TestDb.Empty("billmast", "pbillmast", "disbillmast", "paymentrequest", "ipcounter")
        TestDb.Exec("INSERT INTO portalpatients (pun_slno, pt_no) VALUES (7, 'P0001')")
        TestDb.Exec("INSERT INTO ipcounter (cn_code, cnc_desc) VALUES ('C1', 'MAIN COUNTER')")
        ' A net amount of 1000, of which 600 was received.
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, dm_no, pt_no, ip_no, dmc_cacr, dmd_date, cn_code, mh_code, dmn_netamt, dmn_finalptpayable, dmn_chrecvd) VALUES ('DS1', 'DB1', 'P0001', 'IP1', 'C', $1, 'C1', '01', 1000, 1000, 600)", Date.Today)

        ' The user number is passed as text.
        Dim pending = New PortalUserBLL().GetPendingPayments("7").Rows.Cast(Of DataRow).Single()

        Assert.Equal("DischargeBill", pending("PRC_REQTYPE"))
        ' The pending amount is the unpaid rest: 1000 minus 600 gives 400.
        Assert.Equal(400D, CDec(pending("PRN_REQAMOUNT")))
    End Sub

    <Fact>
    Public Sub RadiologyResultsOfABillAreListedWithoutAHospitalCode()
        TestDb.StartPage()
        TestDb.Empty("scanresult", "billmast", "billdetl", "prodescription", "patient")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, bmd_date, pt_no, ptc_name, mh_code) VALUES ('B1', 'BN1', $1, 'P0001', 'ANNA JOSEPH', '01')", Date.Today)
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, bdc_radorderno) VALUES ('B1', '1', 'XR1', 'RO1')")
        TestDb.Exec("INSERT INTO scanresult (bmc_slno, bmc_cnt, pd_code, pt_no, scan_no, scan_entered) VALUES ('B1', '1', 'XR1', 'P0001', 5, 'Y')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('XR1', 'CHEST X-RAY')")

        ' Only the bill serial is given, yet the entered scan result is found, and its description
        ' comes back title-cased.
        Dim results As DataTable = New PortalUserBLL().GetRadiologyResultBills("B1")

        Assert.Equal("Chest X-Ray", results.Rows.Cast(Of DataRow).Single()("PDC_DESC"))
    End Sub

    <Fact>
    Public Sub InsuranceCompaniesAreListedWithoutPaging()
        TestDb.StartPage()
        TestDb.Empty("customer", "customer_multi")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name, cuc_status) VALUES ('CU1', 'DAMAN', 'Y'), ('CU2', 'AXA', 'Y')")
        TestDb.Exec("INSERT INTO customer_multi (cu_code, mh_code, cuc_status) VALUES ('CU1', '01', 'Y'), ('CU2', '01', 'Y')")

        ' An empty first argument with hospital 01 gives every active company of that hospital,
        ' ordered by name.
        Dim listed As DataTable = New PortalUserBLL().GetInsuranceList("", "01")

        Assert.Equal({"AXA", "DAMAN"}, listed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CUC_NAME"))).ToArray())
    End Sub

    <Fact>
    Public Sub TodaysBlockedTokensAreListedWhenNoDateIsGiven()
        TestDb.StartPage()
        TestDb.Empty("appblock")
        ' The block is dated today at 09:00 and covers tokens 3 to 5.
        TestDb.Exec("INSERT INTO appblock (mh_code, do_code, cs_code, apd_date, apc_canceled, apn_fromtoken, apn_totoken) VALUES ('01', 'D001', 'CS1', $1, 'N', 3, 5)", Date.Today.AddHours(9))

        ' Passing Nothing for the date lists today's blocks.
        Dim blocked As DataTable = New PortalUserBLL().GetBlockedTokens("D001", "01", "CS1", Nothing)

        Assert.Equal(5D, CDec(blocked.Rows.Cast(Of DataRow).Single()("APN_TOTOKEN")))
    End Sub

    <Fact>
    Public Sub FirstFreeRunOfSlotsAfterThePreferredTimeIsOffered()
        TestDb.StartPage()
        TestDb.Empty("docappschedulemast", "advbookblck", "appblock")
        Dim day As New Date(2030, 1, 7)
        ' Fifteen-minute slots from 09:00 to 12:00 with a break from 10:00 to 10:30; the times
        ' apply to the requested day although the row's own date differs.
        TestDb.Exec("INSERT INTO docappschedulemast (doc_slno, dod_con_from, dod_con_to, dod_break_from, dod_break_to, don_duration, mh_code) VALUES ('DS1', '2029-01-01 09:00', '2029-01-01 12:00', '2029-01-01 10:00', '2029-01-01 10:30', 15, '01')")
        ' One booking for D001 on that day, from 09:00 to 09:15.
        TestDb.Exec("INSERT INTO advbookblck (do_code, ptd_date, ptd_datetime, ptd_todatetime, adc_cancel) VALUES ('D001', $1, $2, $3, 'N')", day, day.AddHours(9), day.AddHours(9.25))
        Dim bll As New PortalUserBLL

        ' Two slots wanted after 08:00: the run 09:30 to 10:00 is offered.
        Assert.Equal("09:30-10:00", bll.getfreeslotavailability("DS1", day, day.AddHours(8), "D001", 2, "01"))
        ' Three slots do not fit before the 10:00 break, so the first run after it, 10:30 to
        ' 11:15, is offered.
        Assert.Equal("10:30-11:15", bll.getfreeslotavailability("DS1", day, day.AddHours(8), "D001", 3, "01"))
        ' From 11:30 only two slots remain before 12:00, so a request for three gives NIL-NIL.
        Assert.Equal("NIL-NIL", bll.getfreeslotavailability("DS1", day, day.AddHours(11.5), "D001", 3, "01"))
    End Sub

    <Fact>
    Public Sub NotificationsOfTheUsersListedPatientsAreListedNewestFirst()
        TestDb.StartPage()
        TestDb.Empty("notifications", "portalpatients")
        ' User 4 has P0001 and P0002, and P0003 belongs to user 5.
        TestDb.Exec("INSERT INTO portalpatients (pun_slno, pt_no) VALUES (4, 'P0001'), (4, 'P0002'), (5, 'P0003')")
        TestDb.Exec("INSERT INTO notifications (non_slno, pt_no, noc_title, noc_status) VALUES (1, 'P0001', 'LAB RESULT READY', 'Y'), (2, 'P0002', 'APPOINTMENT TOMORROW', 'Y'), (3, 'P0003', 'BILL DUE', 'Y')")

        ' All three patients are passed, but only the notifications of patients linked to user 4
        ' are returned, highest serial first.
        Dim listed As DataTable = New PortalUserBLL().GetNotificationListForAPI("0", "", "'P0001','P0002','P0003'", "4")

        Assert.Equal({2D, 1D}, listed.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("non_slno"))).ToArray())
    End Sub

    <Fact>
    Public Sub PatientIsValidatedOnlyByTheMobileNumbersConfiguredDigits()
        TestDb.StartPage()
        PutTables()
        TestDb.Empty("hospital", "portalsettings", "users")
        ' The hospital and settings rows switch mobile validation on, with 10 digits compared.
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name, hod_eddate) VALUES ('01', 'CITY HOSPITAL', $1)", Date.Today)
        TestDb.Exec("INSERT INTO portalsettings (mh_code, psc_enablemobilevalidation, psn_validmobiledigits) VALUES ('01', 'Y', 10)")
        Dim bll As New PortalUserBLL

        ' A mobile with a country prefix and a space still matches the stored number on its last
        ' 10 digits.
        Assert.Equal("P0001", bll.ValidatePatient("P0001", "+91 9847000002").Rows(0)("PT_NO"))
        ' A short mobile fails: the two plain methods throw, and the FromAPI variant returns a
        ' message string instead.
        Assert.Throws(Of Exception)(Function() bll.ValidatePatient("P0001", "0002"))
        Assert.Throws(Of Exception)(Function() bll.ValidatePatientForApi("P0001", "0002"))
        Assert.IsType(Of String)(bll.ValidatePatientFromAPI("P0001", "0002"))

        ' With the settings row gone, the mobile is still compared, and a wrong number throws.
        TestDb.Empty("portalsettings")
        Assert.Throws(Of Exception)(Function() bll.ValidatePatient("P0001", "1111111111"))
    End Sub

    <Fact>
    Public Sub PatientNumberIsValidatedOnlyWithTheFirstFiveLettersOfTheName()
        TestDb.StartPage()
        PutTables()
        Dim bll As New PortalUserBLL

        ' The full name matches; leaving out the name gives the mismatch text; a single letter is
        ' refused with a string as well.
        Assert.IsType(Of DataTable)(bll.ValidatePatientMRDWithNameFromAPI("P0001", "Anna Joseph"))
        Assert.Equal("MRD Number is not Matching. Please check in Hospital Records.", bll.ValidatePatientMRDWithNameFromAPI("P0001"))
        Assert.IsType(Of String)(bll.ValidatePatientMRDWithNameFromAPI("P0001", "A"))
    End Sub

End Class
