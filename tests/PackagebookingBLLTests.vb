' Seeds one hospital-day of portal package bookings along with the patient, salutation, portal
' member, portal user and package rows they join to. It then calls get_packbookdata once and
' checks which bookings come back, in what order, and how each name is built. StartPage runs
' first, and the listed tables are emptied, so only the seeded rows can match.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PackagebookingBLL.get_packbookdata: a hospital's health-package bookings made on the portal for
''' a day (PORTALPACKAGEBOOKINGS with the package), named from the registered patient or else from the
''' portal member; cancelled bookings and other days are left out.
''' </summary>
Public Class PackagebookingBLLTests

    <Fact>
    Public Sub ListsTheDaysBookingsWithThePatientsName()
        TestDb.StartPage()
        TestDb.Empty("portalpackagebookings", "packagemaster", "patient", "salutation", "portalpatients", "portaluser", "portalpackages")
        ' The day is bound as $1 and the following day as $2 in the booking insert, so B4 differs
        ' from B2 only in its booking date.
        Dim day = New Date(2024, 3, 5)
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.'), ('MS', 'Ms')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO portalpatients (pun_slno, ppn_memberslno, ptc_name, sa_code) VALUES (7, 2, 'ANNA JOSEPH', 'MS')")
        TestDb.Exec("INSERT INTO portaluser (pun_slno, puc_name) VALUES (7, 'JOSEPH K')")
        TestDb.Exec("INSERT INTO packagemaster (pk_code, pkc_desc, pkn_amount) VALUES ('PK1', 'MASTER HEALTH CHECK', 2500)")
        ' Of the five bookings, B3 is cancelled ('Y'), B4 falls on the next day and B5 belongs to
        ' hospital '02'. That leaves only B1 and B2 for hospital '01' on the day.
        TestDb.Exec("INSERT INTO portalpackagebookings (pbc_slno, mh_code, pk_code, pbd_bookingdate, pbc_cancel, pt_no, pun_slno, ppn_memberslno) VALUES " &
                    "('B1', '01', 'PK1', $1, 'N', NULL, 7, 2), ('B2', '01', 'PK1', $1, 'N', 'P0001', 7, 1), ('B3', '01', 'PK1', $1, 'Y', 'P0001', 7, 1), " &
                    "('B4', '01', 'PK1', $2, 'N', 'P0001', 7, 1), ('B5', '02', 'PK1', $1, 'N', 'P0001', 7, 1)", day, day.AddDays(1))

        Dim bookings As DataTable = New PackagebookingBLL().get_packbookdata("01", day)

        ' The test fixes B2 ahead of B1 in the result.
        Assert.Equal({"B2", "B1"}, bookings.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PBC_SLNO"))).ToArray())
        ' The stored upper-case name is returned in title case, after the salutation alias.
        Assert.Equal("Mr. John Mathew", bookings.Rows(0)("PTNAME"))
        ' B1 has no PT_NO, so its number reads "New" and its name is taken from portal member 2 of
        ' portal user 7.
        Assert.Equal("New", bookings.Rows(1)("PTNO"))
        ' The alias is stored as 'Ms' without a dot, yet it is read as "Ms.", just as the stored
        ' 'Mr.' is.
        Assert.Equal("Ms. Anna Joseph", bookings.Rows(1)("PTNAME"))
        Assert.Equal("JOSEPH K", bookings.Rows(1)("P_USER"))
        Assert.Equal("MASTER HEALTH CHECK", bookings.Rows(1)("PKC_DESC"))
        ' The amount goes through CDec, so the check holds whatever numeric type the column comes
        ' back as.
        Assert.Equal(2500D, CDec(bookings.Rows(1)("PKN_AMOUNT")))
    End Sub

End Class
