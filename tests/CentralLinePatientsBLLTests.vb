' Tests for CentralLinePatientsBLL run against the test database. Each Fact first calls
' TestDb.StartPage and empties centralline and ventilatorpatlist. It then saves lines through
' SaveCentralLinePatientDetails, using a header from Header, and reads them back with
' LoadCentralLinePatientDetails. The header's CallFrom value decides which table the lines go to
' and are read from.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CentralLinePatientsBLL: an inpatient's central lines (CENTRALLINE, by serial) are added, then
''' updated with their removal, by SaveCentralLinePatientDetails and listed by
''' LoadCentralLinePatientDetails; called from the ventilator page the same entries go to
''' VENTILATORPATLIST instead.
''' </summary>
Public Class CentralLinePatientsBLLTests

    ''' <summary>
    ''' A fixed insert time keeps the expected dates exact. The second line is inserted two hours
    ''' after the first.
    ''' </summary>
    Private ReadOnly Inserted As New Date(2024, 6, 5, 14, 30, 0)

    Private Function Header(ByVal callFrom As String) As CentralLinePatientsDto
        Return New CentralLinePatientsDto With {.PtNo = "P1", .IpNo = "IP1", .DoCode = "D001", .UsCode = "ADMN", .MhCode = "01", .CallFrom = callFrom}
    End Function

    <Fact>
    Public Sub LinesAreAddedThenUpdatedWithTheirRemoval()
        TestDb.StartPage()
        TestDb.Empty("centralline", "ventilatorpatlist")
        Dim lines As New List(Of CentralLinePatientsDto) From {
            New CentralLinePatientsDto With {.SerialNo = "1", .InsertDate = Inserted}, New CentralLinePatientsDto With {.SerialNo = "2", .InsertDate = Inserted.AddHours(2)}}

        Dim added = New CentralLinePatientsBLL().SaveCentralLinePatientDetails(Header("CentralLine"), lines)
        ' Only the first line gets a removal date. The second save sends the same serials again,
        ' and the later asserts expect two rows, so the lines are updated and not added again.
        lines(0).RemoveDate = Inserted.AddDays(3)
        Dim updated = New CentralLinePatientsBLL().SaveCentralLinePatientDetails(Header("CentralLine"), lines)
        Dim shown As DataTable = New CentralLinePatientsBLL().LoadCentralLinePatientDetails("P1", "IP1")

        Assert.True(added)
        Assert.True(updated)
        Assert.Equal({1D, 2D}, shown.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("ItemSlno"))).ToArray())
        Assert.Equal(Inserted, shown.Rows(0)("InsertDate"))
        ' The removal date is Inserted plus three days, which is 8 June 2024 at 14:30. It comes
        ' back as text in dd/MM/yyyy hh:mm:ss tt form, while InsertDate comes back as a Date.
        Assert.Equal("08/06/2024 02:30:00 PM", shown.Rows(0)("RemovalDate"))
        Assert.Equal(DBNull.Value, shown.Rows(1)("RemovalDate"))
        ' Saving from the central line page leaves the ventilator list with no rows.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM ventilatorpatlist").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub VentilatorEntriesGoToTheVentilatorList()
        TestDb.StartPage()
        TestDb.Empty("centralline", "ventilatorpatlist")

        Assert.True(New CentralLinePatientsBLL().SaveCentralLinePatientDetails(Header("Ventilator"), New List(Of CentralLinePatientsDto) From {New CentralLinePatientsDto With {.SerialNo = "1", .InsertDate = Inserted}}))

        ' The three-argument load with "Ventilator" reads the ventilator list. The two-argument
        ' load finds nothing, because that entry never reached centralline.
        Assert.Equal(1, New CentralLinePatientsBLL().LoadCentralLinePatientDetails("P1", "IP1", "Ventilator").Rows.Count)
        Assert.Equal(0, New CentralLinePatientsBLL().LoadCentralLinePatientDetails("P1", "IP1").Rows.Count)
    End Sub

End Class
