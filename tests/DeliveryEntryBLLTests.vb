' Records one delivery with one attending nurse and one attending doctor through
' DeliveryEntryBLL.Save. It then reads the delivery back with GetDeliveryDetails and GetNurseNames
' and checks the doctor row directly. The delivery type, unit, anaesthesia and nurse masters are
' seeded so that the lookups return their descriptions.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DeliveryEntryBLL.Save records a delivery (DELIVERYREGISTER) under a new serial with the nurses and
''' doctors who attended (DELREGNURSE, DELREGDOCTOR); GetDeliveryDetails reads it back with its
''' type, unit and anaesthesia, and GetNurseNames marks the attending nurses.
''' </summary>
Public Class DeliveryEntryBLLTests

    <Fact>
    Public Sub DeliveryIsRecordedWithItsAttendantsAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("deliveryregister", "delregnurse", "delregdoctor", "deliverytypeob", "unit", "anestype", "nurse")
        TestDb.Exec("INSERT INTO deliverytypeob (dt_code, dtc_desc) VALUES ('BR', 'BREECH')")
        TestDb.Exec("INSERT INTO unit (ut_code, utc_desc) VALUES ('U2', 'OBSTETRICS UNIT II')")
        TestDb.Exec("INSERT INTO anestype (an_code, anc_desc, anc_status) VALUES ('SP', 'SPINAL', 'Y')")
        ' Two nurses exist, but only BINDU, serial 2, attends this delivery.
        TestDb.Exec("INSERT INTO nurse (nr_slno, nr_name) VALUES ('1', 'ANNIE'), ('2', 'BINDU')")
        Dim born As New Date(2024, 3, 5, 14, 5, 30)

        Dim delivery = New DeliveryDto With {.PT_NO = "P001", .IP_NO = "IP001", .DO_CODE = "D001", .DRC_DELTYPE = "N", .DRC_ABNORMALTYPE = "BR",
            .DRD_DELIVERYDATE = born, .DRN_GRAVIDA = "2", .DRN_PARA = "1", .DRD_EDD = New Date(2024, 3, 10), .DRC_DELIVERYNOTES = " UNEVENTFUL ",
            .DRC_ANESTHTYPE = "SP", .DRC_BABYSEX = "F", .DRN_BABYWT = "3.1", .DRC_ALIVE = "Y", .DRN_APGARONE = "8", .DRN_APGARFIVE = "9",
            .DRN_CONDUCTEDDOCODE = "D001", .DRC_UNIT = "U2"}
        Assert.True(New DeliveryEntryBLL().Save(delivery, New List(Of DelregNurseDto) From {New DelregNurseDto With {.NR_SLNO = "2"}},
                                                New List(Of DelregDoctorDto) From {New DelregDoctorDto With {.Docode = "D002"}}))

        ' Save writes the new serial into the DTO, and the nurse and doctor rows are looked up by
        ' it.
        Assert.Equal(Date.Now.Year & "01000001", delivery.DRC_SLNO)
        Dim found As DataTable = New DeliveryEntryBLL().GetDeliveryDetails("D001", "IP001", "P001")
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal(born, found.Rows(0)("DRD_DELIVERYDATE"))
        Assert.Equal(New Date(2024, 3, 10), found.Rows(0)("DRD_EDD"))
        ' Gravida, given as the string "2", reads back as the decimal 2.
        Assert.Equal(2D, found.Rows(0)("DRN_GRAVIDA"))
        ' Haemoglobin was never set, so it is stored as null.
        Assert.Equal(DBNull.Value, found.Rows(0)("DRN_HB"))
        Assert.Equal(3.1D, found.Rows(0)("DRN_BABYWT"))
        ' The notes are stored with their surrounding spaces trimmed.
        Assert.Equal("UNEVENTFUL", found.Rows(0)("DRC_DELIVERYNOTES"))
        Assert.Equal("BREECH", found.Rows(0)("DTC_DESC"))
        Assert.Equal("OBSTETRICS UNIT II", found.Rows(0)("UTC_DESC"))
        Assert.Equal("SPINAL", found.Rows(0)("ANC_DESC"))
        Dim nurses As DataTable = New DeliveryEntryBLL().GetNurseNames(delivery.DRC_SLNO)
        ' GetNurseNames returns every nurse; attendance shows in DRC_SLNO, which is null for ANNIE
        ' and holds the delivery's serial for BINDU.
        Assert.Equal({"ANNIE", "BINDU"}, nurses.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("NR_NAME"))).ToArray())
        Assert.Equal(DBNull.Value, nurses.Rows(0)("DRC_SLNO"))
        Assert.Equal(delivery.DRC_SLNO, nurses.Rows(1)("DRC_SLNO"))
        Assert.Equal("D002", TestDb.Rows("SELECT do_code FROM delregdoctor WHERE drc_slno = $1", delivery.DRC_SLNO).Rows(0)(0))
        ' mh_code is stored as "01" even though the DTO does not set it.
        Assert.Equal("01", TestDb.Rows("SELECT mh_code FROM deliveryregister").Rows(0)(0))
    End Sub

End Class
