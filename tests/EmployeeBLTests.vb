' Checks EmployeeBL's directory reads against the test database. One fact seeds an employee with
' department, designation, type, grade, two qualifications, two languages and two dependent
' patients, then checks the formatted row and the dependents list. The other fact checks that two
' dependents neither repeat the employee's row nor go uncounted.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' EmployeeBL: the staff directory. GetEmpDatatable lists employees (EMPLOYMAST with department,
''' designation, type and grade) with their qualifications and languages gathered into one text
''' each and their registered dependents counted (one row per employee); GetEmpDependents lists
''' those dependents (patients carrying the employee's code).
''' </summary>
Public Class EmployeeBLTests

    ''' <summary>
    ''' The expected row shows the formatting: names and descriptions in title case, sex F as
    ''' Female, eml_active T as Active, and the birth date as day-month-year. Qualifications and
    ''' languages are each joined by commas in alphabetical order.
    ''' </summary>
    <Fact>
    Public Sub EmployeeIsListedWithQualificationsLanguagesAndDependents()
        TestDb.StartPage()
        TestDb.Empty("employmast", "deptmast", "emptype", "desigmast", "grademast", "reg_profskill", "temp_quali", "reg_langmast", "reg_lang", "patient")
        TestDb.Exec("INSERT INTO deptmast (dp_code, dpc_desc) VALUES ('D1', 'NURSING')")
        TestDb.Exec("INSERT INTO desigmast (ds_code, dsc_desc) VALUES ('S1', 'STAFF NURSE')")
        TestDb.Exec("INSERT INTO emptype (ty_code, tyc_name) VALUES ('T1', 'PERMANENT')")
        TestDb.Exec("INSERT INTO grademast (gr_code, grc_desc) VALUES ('G1', 'GRADE A')")
        TestDb.Exec("INSERT INTO employmast (em_code, emc_alias, emc_name, dp_code, ds_code, ty_code, gr_code, emc_sex, emd_dob, eml_active) VALUES " &
                    "('1001', 'E01', 'ANNA JOSEPH', 'D1', 'S1', 'T1', 'G1', 'F', '1990-05-04', 'T')")
        TestDb.Exec("INSERT INTO reg_profskill (em_code, regid, subject) VALUES ('1001', 'R1', 'CRITICAL CARE')")
        TestDb.Exec("INSERT INTO temp_quali (em_code, qua_cource) VALUES ('1001', 'GNM'), ('1001', 'BSC NURSING')")
        TestDb.Exec("INSERT INTO reg_langmast (language_id, language) VALUES ('L1', 'ENGLISH'), ('L2', 'ARABIC')")
        TestDb.Exec("INSERT INTO reg_lang (regid, language_id) VALUES ('R1', 'L1'), ('R1', 'L2')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptc_empid, deppenduniq, ptc_loadd1, ptc_loadd2) VALUES " &
                    "('P101', 'MARIA JOSEPH', 'F', 'E01', 'D1', 'MG ROAD', 'KOCHI'), ('P102', 'JOHN JOSEPH', 'M', 'E01', 'D2', NULL, NULL)")

        ' The employee filter is passed as an SQL fragment on EMPLOYMAST.EMC_ALIAS. Dependents are
        ' the patients whose ptc_empid equals that alias.
        Dim employees As DataTable = New EmployeeBL().GetEmpDatatable(" AND EMPLOYMAST.EMC_ALIAS = 'E01' ")
        Dim dependents As DataTable = New EmployeeBL().GetEmpDependents("E01")

        Assert.Equal({"E01"}, employees.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("EMPCODE"))).Distinct().ToArray())
        ' DEPNCNT is summed over all rows, so this check holds even if the employee's row
        ' repeated; the next fact pins it to one row.
        Assert.Equal(2D, employees.Rows.Cast(Of DataRow).Sum(Function(r) CDec(r("DEPNCNT"))))
        Dim anna = employees.Rows(0)
        Assert.Equal("Anna Joseph", anna("EMPNAME"))
        Assert.Equal("Nursing", anna("DEPARTMENT"))
        Assert.Equal("Staff Nurse", anna("DESIGNATION"))
        Assert.Equal("Female", anna("GENDER"))
        Assert.Equal("04-05-1990", anna("DOB"))
        Assert.Equal("Active", anna("STATUS"))
        Assert.Equal("BSC NURSING,GNM", anna("QUALIFICATIONS"))
        Assert.Equal("ARABIC,ENGLISH", anna("KNOWNLANGUAGES"))
        Assert.Equal(2, dependents.Rows.Count)
        Assert.Equal("MARIA JOSEPH", dependents.Select("PT_NO = 'P101'")(0)("PTC_PTNAME"))
        ' The two address lines are joined by a comma and followed by two spaces; the second
        ' dependent, whose address lines are null, is still counted among the two rows.
        Assert.Equal("MG ROAD,KOCHI  ", dependents.Select("PT_NO = 'P101'")(0)("ADDR"))
    End Sub

    ''' <summary>
    ''' Two dependents give one employee row with DEPNCNT 2, so the count is taken per employee and
    ''' the row is not repeated per dependent.
    ''' </summary>
    <Fact>
    Public Sub EmployeeWithTwoDependentsIsListedOnceWithBothCounted()
        TestDb.StartPage()
        TestDb.Empty("employmast", "deptmast", "emptype", "desigmast", "grademast", "reg_profskill", "temp_quali", "patient")
        TestDb.Exec("INSERT INTO deptmast (dp_code, dpc_desc) VALUES ('D1', 'NURSING')")
        TestDb.Exec("INSERT INTO desigmast (ds_code, dsc_desc) VALUES ('S1', 'STAFF NURSE')")
        TestDb.Exec("INSERT INTO emptype (ty_code, tyc_name) VALUES ('T1', 'PERMANENT')")
        TestDb.Exec("INSERT INTO grademast (gr_code, grc_desc) VALUES ('G1', 'GRADE A')")
        TestDb.Exec("INSERT INTO employmast (em_code, emc_alias, emc_name, dp_code, ds_code, ty_code, gr_code, eml_active) VALUES ('1001', 'E01', 'ANNA JOSEPH', 'D1', 'S1', 'T1', 'G1', 'T')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_empid, deppenduniq) VALUES ('P101', 'MARIA JOSEPH', 'E01', 'D1'), ('P102', 'JOHN JOSEPH', 'E01', 'D2')")

        Dim employees As DataTable = New EmployeeBL().GetEmpDatatable(" AND EMPLOYMAST.EMC_ALIAS = 'E01' ")

        Assert.Equal(1, employees.Rows.Count)
        Assert.Equal(2D, CDec(employees.Rows(0)("DEPNCNT")))
    End Sub

End Class
