Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' SpecialityBLL.RetrieveAsDt: the active specialities matching the page's criteria (here a
''' department), by name, with Active shown as Yes; inactive ones are left out.
''' </summary>
Public Class SpecialityBLLTests

    <Fact>
    Public Sub ListsActiveSpecialitiesOfADepartmentByName()
        TestDb.StartPage()
        TestDb.Empty("speciality")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc, spc_alias, spc_status, dp_code, us_code) VALUES " &
                    "('02', 'GENERAL MEDICINE', 'GM', 'Y', '01', 'ADMN'), ('01', 'CARDIOLOGY', 'CA', 'Y', '01', 'ADMN'), " &
                    "('03', 'NEPHROLOGY', 'NE', 'N', '01', 'ADMN'), ('04', 'DISPENSING', 'DS', 'Y', '02', 'ADMN')")
        Dim criteria As New Criteria
        criteria.Add("DP_CODE", "=", "01", "")

        Dim found As DataTable = New SpecialityBLL().RetrieveAsDt(criteria)

        Assert.Equal({"CARDIOLOGY", "GENERAL MEDICINE"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SpName"))).ToArray())
        Assert.Equal("01", found.Rows(0)("SpCode"))
        Assert.Equal("CA", found.Rows(0)("SpShortName"))
        Assert.Equal("Yes", found.Rows(0)("Active"))
    End Sub

End Class
