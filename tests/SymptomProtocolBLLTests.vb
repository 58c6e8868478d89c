Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' SymptomProtocolBLL.GetSymptomDetailsBySymptomCode: one symptom protocol (SYMPTOMPROTOMST) with
''' its lines (SYMPTOMPROTODET) numbered in line order, names in initial capitals, and the user
''' who made it.
''' </summary>
Public Class SymptomProtocolBLLTests

    <Fact>
    Public Sub ProtocolIsReadWithItsLinesInOrder()
        TestDb.StartPage()
        TestDb.Empty("symptomprotomst", "symptomprotodet", "users")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN USER')")
        TestDb.Exec("INSERT INTO symptomprotomst (spn_code, spc_desc, us_code) VALUES (1, 'FEVER WITH CHILLS', 'ADMN'), (2, 'CHEST PAIN', 'ADMN')")
        TestDb.Exec("INSERT INTO symptomprotodet (spn_code, sdn_slno, sdc_desc) VALUES (1, 5, 'CHECK TEMPERATURE'), (1, 2, 'ASK DURATION'), (2, 1, 'ECG')")

        Dim found As DataTable = New SymptomProtocolBLL().GetSymptomDetailsBySymptomCode("1")

        Assert.Equal({"Ask Duration", "Check Temperature"}, found.Rows.Cast(Of DataRow).OrderBy(Function(r) CLng(r("Sl_No"))).Select(Function(r) CStr(r("SDC_DESC"))).ToArray())
        Assert.Equal("Fever With Chills", found.Rows(0)("spc_desc"))
        Assert.Equal("Admin User", found.Rows(0)("USC_NAME"))
    End Sub

End Class
