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
''' </summary>
Public Class TVDisplaySystemBLLTests

    Private Function Room(ByVal desc As String, ByVal display As String, ByVal status As Char) As TVConsultingRooms
        Return New TVConsultingRooms With {.MhCode = "01", .TrcDesc = desc, .TrcDisplayName = display, .TrcStatus = status, .UserCode = "ADMN", .TrcType = "OPR"}
    End Function

    Private Sub PutHospital()
        TestDb.Empty("tvpatcallrooms", "multihospital", "applog")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc) VALUES ('01', 'CITY HOSPITAL')")
    End Sub

    <Fact>
    Public Sub RoomsAreWrittenAndListed()
        TestDb.StartPage()
        PutHospital()
        Dim first = Room("ENT CONSULTING", "ROOM 2", "Y"c)
        Dim second = Room("EYE CONSULTING", "ROOM 1", "N"c)

        Assert.True(New TVDisplaySystemBLL().SaveTVConsultingRooms(first))
        Assert.True(New TVDisplaySystemBLL().SaveTVConsultingRooms(second))
        Dim found As DataTable = New TVDisplaySystemBLL().GetTVConsultingRooms("01")
        Dim active As DataTable = New TVDisplaySystemBLL().GetTVConsultingRoomsforSearch("01")

        Assert.Equal(1.0, first.TrnSlNo)
        Assert.Equal(2.0, second.TrnSlNo)
        Assert.Equal({"EYE CONSULTING", "ENT CONSULTING"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TRC_DESC"))).ToArray())
        Assert.Equal("CITY HOSPITAL", found.Rows(0)("MHC_DESC"))
        Assert.Equal("N", found.Rows(0)("TRC_STATUS"))
        Assert.Equal("OPR", found.Rows(0)("TRC_TYPE"))
        Assert.Equal({"ENT CONSULTING"}, active.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TRC_DESC"))).ToArray())
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM applog WHERE apc_module = 'TV' AND apc_type = 'TV ROOM'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub AnotherRoomOfTheSameDescriptionIsFound()
        TestDb.StartPage()
        PutHospital()
        Dim saved = Room("ENT CONSULTING", "ROOM 2", "Y"c)
        Call New TVDisplaySystemBLL().SaveTVConsultingRooms(saved)

        Assert.Equal(1, New TVDisplaySystemBLL().DuplicateTVConsultingRooms(Room(" ent consulting ", "ROOM 9", "Y"c), "01"))
        Assert.Equal(0, New TVDisplaySystemBLL().DuplicateTVConsultingRooms(saved, "01"))
    End Sub

End Class
