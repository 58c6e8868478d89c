' Checks AntenatalBLL's readers of antenatal course, previous pregnancies, notes and obstetric
' remarks against tables seeded per test. Each test empties only the tables it reads and then
' inserts one patient's visits under several consultation keys. A second patient is always added
' to catch a missing patient filter. Dates are asserted either as dd/MM/yyyy text or as Date
' values, depending on what each reader returns.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' AntenatalBLL.LoadAntenatalCourse: the patient's antenatal visits of the other consultations of
''' this pregnancy (from its start key on), newest first. LoadPrevPregnancyDetails falls back to
''' the patient's latest recorded previous pregnancies when the consultation has none.
''' </summary>
Public Class AntenatalBLLTests

    <Fact>
    Public Sub ListsTheCourseOfThePregnancysOtherVisitsNewestFirst()
        TestDb.StartPage()
        TestDb.Empty("antenatalnotes_course")
        ' P1 has visits under consultation keys 5, 10, 20 and 30; P2's visit under key 20 is the
        ' control row.
        TestDb.Exec("INSERT INTO antenatalnotes_course (pt_no, opn_key, do_code, ac_date, ac_weight, ac_bp, and_retvisit) VALUES " &
                    "('P1', 5, 'D001', '2024-01-10', '55', '110/70', NULL), ('P1', 10, 'D001', '2024-02-10', '57', '120/80', '2024-03-10'), " &
                    "('P1', 20, 'D001', '2024-03-10', '59', '118/76', '2024-04-10'), ('P1', 30, 'D001', '2024-04-10', '61', '120/78', NULL), " &
                    "('P2', 20, 'D001', '2024-03-11', '70', '130/90', NULL)")

        ' Consultation 30 with start key 10: key 5 falls before the pregnancy and key 30 is the
        ' consultation itself, so only keys 20 and 10 remain, with 20 first.
        Dim course As DataTable = New AntenatalBLL().LoadAntenatalCourse(30, "P1", "N", 10)

        ' Stored dates come back as text, for example 2024-03-10 becomes "10/03/2024".
        Assert.Equal({"10/03/2024", "10/02/2024"}, course.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("AC_DATE"))).ToArray())
        Assert.Equal("59", course.Rows(0)("AC_WEIGHT"))
        Assert.Equal("10/04/2024", course.Rows(0)("AND_RETVISIT"))
        ' The seed has no Saved column, so "T" is set on the rows by the reader.
        Assert.Equal("T", course.Rows(0)("Saved"))
    End Sub

    <Fact>
    Public Sub ConsultationWithoutPreviousPregnanciesShowsThePatientsLatest()
        TestDb.StartPage()
        TestDb.Empty("antenatalnotes_prevpreg")
        ' Consultation 120 has no rows of its own. P1's latest set is key 95 with two rows, an
        ' older single row is under key 80, and P2's key 99 is the control.
        TestDb.Exec("INSERT INTO antenatalnotes_prevpreg (opn_key, pp_slno, pt_no, pp_year, pp_deltype) VALUES " &
                    "(80, '1', 'P1', '2015', 'LSCS'), (95, '1', 'P1', '2016', 'NORMAL'), (95, '2', 'P1', '2019', 'LSCS'), (99, '1', 'P2', '2020', 'NORMAL')")

        Dim pregnancies As DataTable = New AntenatalBLL().LoadPrevPregnancyDetails(120, "P1")
        ' With "SUMMARY" there is no fallback, so the same consultation yields zero rows.
        Dim forSummary As DataTable = New AntenatalBLL().LoadPrevPregnancyDetails(120, "P1", "SUMMARY")

        Assert.Equal({"2016", "2019"}, pregnancies.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PP_YEAR"))).OrderBy(Function(y) y).ToArray())
        ' Every row comes from key 95, so the fallback takes the whole set of the latest key and
        ' mixes in nothing from key 80.
        Assert.True(pregnancies.Rows.Cast(Of DataRow).All(Function(r) CInt(r("OPN_KEY")) = 95))
        Assert.Equal(0, forSummary.Rows.Count)
    End Sub

    <Fact>
    Public Sub NotesOfTheConsultationAndRemarksOfThePatientsOtherVisits()
        TestDb.StartPage()
        TestDb.Empty("antenatalnotes", "obstetricsremarks")
        TestDb.Exec("INSERT INTO antenatalnotes (opn_key, pt_no, do_code, ant_date, gravida, anc_obstetrics, anc_obstetricschart) VALUES " &
                    "(30, 'P1', 'D001', '2024-04-10', 'G2', 'Y', NULL), (20, 'P1', 'D001', '2024-03-10', 'G2', NULL, 'Y'), (31, 'P2', 'D001', '2024-04-10', 'G1', NULL, NULL)")
        TestDb.Exec("INSERT INTO obstetricsremarks (orn_slno, opn_key, pt_no, ord_date, orc_haemoglobin, orc_bloodgroup) VALUES " &
                    "(1, 10, 'P1', '2024-02-10', '10.5', 'O+'), (2, 20, 'P1', '2024-03-10', '11.2', 'O+'), (3, 30, 'P1', '2024-04-10', '11.8', 'O+'), (4, 20, 'P2', '2024-03-11', '9.0', 'B+')")

        Dim notes As DataTable = New AntenatalBLL().LoadAntenatalNotes(30)
        ' With key 0, the patient and doctor select the notes, and "OBSTETRICS" keeps only notes
        ' flagged in anc_obstetrics. That leaves key 30's note; key 20 is flagged only in the
        ' chart column.
        Dim chartNotes As DataTable = New AntenatalBLL().LoadAntenatalNotes(0, "P1", "D001", Nothing, Nothing, "OBSTETRICS")
        ' Of P1's remarks under keys 10, 20 and 30, only the one under key 20 is expected, which
        ' is 11.2; P2's row under key 20 is excluded by patient.
        Dim remarks As DataTable = New AntenatalBLL().LoadObstetricsRemarks(30, "P1", 20)

        Assert.Equal(1, notes.Rows.Count)
        Assert.Equal("G2", notes.Rows(0)("gravida"))
        Assert.Equal({New Date(2024, 4, 10)}, chartNotes.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("ant_date"))).ToArray())
        Assert.Equal({"11.2"}, remarks.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ORC_HAEMOGLOBIN"))).ToArray())
        Assert.Equal("10/03/2024", remarks.Rows(0)("ORD_DATE"))
    End Sub

End Class
