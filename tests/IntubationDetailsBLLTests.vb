' One test seeds a device code in intubation and saves a device for IP1 through
' IntubationDetailsBLL. It then reads the device back with GetIntubationDetails and checks the
' joined description, the formatted time and the fields taken from the session, and a raw query
' confirms the stored mh_code.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IntubationDetailsBLL.SaveIntubationDetails records a device put into an inpatient (serial from
''' FN_NSINTUBATION_SLNO, the session's hospital and user); GetIntubationDetails lists the patient's
''' devices with their names and times.
''' </summary>
Public Class IntubationDetailsBLLTests

    <Fact>
    Public Sub InsertedDeviceIsWrittenAndListed()
        TestDb.StartPage()
        TestDb.Empty("intubationdetails", "intubation")
        ' This row supplies the IBC_DESC that the listing returns for IB1.
        TestDb.Exec("INSERT INTO intubation (ib_code, ibc_desc, ibc_status) VALUES ('IB1', 'ENDOTRACHEAL TUBE', 'Y')")
        Dim device As New IntubationDetailsDto With {.PatientNo = "P1", .IPNO = "IP1", .DoCode = "DR1", .NsCode = "NS1", .IBCode = "IB1",
                                                     .InsertedBy = "DR. MEERA", .Remarks = "SIZE 7.5"}
        device.InsertedDate = New Date(2026, 3, 4, 14, 30, 0)

        Assert.True(New IntubationDetailsBLL().SaveIntubationDetails(device))

        Dim found = New IntubationDetailsBLL().GetIntubationDetails("IP1").Rows.Cast(Of DataRow).Single()
        ' The save writes the new serial back into device.SLNO. On an empty table the expected
        ' value starts with the current year from Date.Now, not the year of InsertedDate.
        Assert.Equal(Date.Now.Year & "01000001", device.SLNO)
        Assert.Equal(device.SLNO, found("ITC_SLNO"))
        Assert.Equal("ENDOTRACHEAL TUBE", found("IBC_DESC"))
        Assert.Equal("04/03/2026 02:30 PM", found("INSERTEDDATE"))
        Assert.Equal("DR. MEERA", found("ITC_INSERTEDBY"))
        Assert.Equal("SIZE 7.5", found("ITC_REMARKS"))
        ' The DTO does not carry US_CODE or mh_code, so these come from the session set up by
        ' StartPage.
        Assert.Equal("ADMN", found("US_CODE"))
        Assert.Equal("01", TestDb.Rows("SELECT mh_code FROM intubationdetails").Rows(0)(0))
    End Sub

End Class
