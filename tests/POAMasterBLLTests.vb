Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' POAMasterBLL.POARetrieveAsDt: the present-on-admission codes (POAMASTER) by description; every
''' word searched must stand in the description, and a code search also finds its words in it.
''' </summary>
Public Class POAMasterBLLTests

    Private Shared Function Codes(ByVal table As DataTable) As String()
        Return table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PA_CODE"))).ToArray()
    End Function

    <Fact>
    Public Sub FindsCodesByEveryWordOfTheDescriptionOrByCode()
        TestDb.StartPage()
        TestDb.Empty("poamaster")
        TestDb.Exec("INSERT INTO poamaster (pa_code, pac_desc, us_code) VALUES ('Y', 'PRESENT ON ADMISSION', 'ADMN'), " &
                    "('N', 'NOT PRESENT ON ADMISSION', 'ADMN'), ('U', 'UNKNOWN', 'ADMN'), ('W', 'CLINICALLY INDETERMINATE', 'ADMN')")

        Assert.Equal({"W", "N", "Y", "U"}, Codes(New POAMasterBLL().POARetrieveAsDt()))
        Assert.Equal({"N", "Y"}, Codes(New POAMasterBLL().POARetrieveAsDt("", "admission present")))
        Assert.Equal({"U"}, Codes(New POAMasterBLL().GetPOAByPACODE("U")))
        Assert.Equal({"W"}, Codes(New POAMasterBLL().GetPOAByPACODE("clinically")))
    End Sub

End Class
