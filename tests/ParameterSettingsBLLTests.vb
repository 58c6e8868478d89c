' Saves one hospital's inpatient billing parameters and reads them back. The checks cover the
' saved values, another hospital's row, the single HOSPITAL row and the APPLOG entry. A second
' test sends a text value holding an apostrophe through SaveData and RetrieveparamData. Each test
' empties all three tables before seeding them.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ParameterSettingsBLL.SaveData writes a hospital's inpatient billing parameters (its IPPARAM row)
''' and the service tax settings (HOSPITAL) and logs the change (APPLOG); RetrieveparamData reads
''' the hospital's parameters back.
''' </summary>
Public Class ParameterSettingsBLLTests

    <Fact>
    Public Sub SavedParametersAreReadBackForTheHospital()
        TestDb.StartPage()
        TestDb.Empty("ipparam", "hospital", "applog")
        ' Rows for two hospitals are seeded, so the assertion for '02' can show that SaveData
        ' changes only the IPPARAM row whose mh_code matches the dto.
        TestDb.Exec("INSERT INTO ipparam (mh_code, ip_key, ipc_billsep, ipn_cash) VALUES ('01', '1', 'N', 1), ('02', '2', 'N', 1)")
        ' The hospital row has no code. The service registration number asserted later is read
        ' with an unfiltered select from this single row.
        TestDb.Exec("INSERT INTO hospital (hoc_name) VALUES ('GENERAL HOSPITAL')")
        Dim settings As New ParameterSettingsDto With {
            .MH_CODE = "01", .IPC_BILLSEP = "Y", .IPN_CASH = 4, .IPN_CREDIT = 5, .IPN_DAYS = 3, .IPD_LASTIPNUMBER = 1250,
            .IPC_HALFDAYROOMRENT = "Y", .IPN_MINHRFORHALFDAYRENT = 6, .IPN_REIPHOURS = 48, .Ipn_Backdays = 2, .Ipc_Taxwithslab = "Y",
            .hoc_serviceregno = "ST-0042"}

        Dim saved = New ParameterSettingsBLL().SaveData(settings)
        Dim found As DataTable = New ParameterSettingsBLL().RetrieveparamData("01")

        ' RetrieveparamData("01") returns one row even though IPPARAM holds two.
        Assert.True(saved)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("Y", found.Rows(0)("IPC_BILLSEP"))
        Assert.Equal(4D, CDec(found.Rows(0)("IPN_CASH")))
        Assert.Equal(3D, CDec(found.Rows(0)("IPN_DAYS")))
        Assert.Equal(1250D, CDec(found.Rows(0)("IPD_LASTIPNUMBER")))
        Assert.Equal("Y", found.Rows(0)("IPC_HALFDAYROOMRENT"))
        Assert.Equal(48D, CDec(found.Rows(0)("IPN_REIPHOURS")))
        Assert.Equal("N", TestDb.Rows("SELECT ipc_billsep FROM ipparam WHERE mh_code = '02'").Rows(0)(0))
        Assert.Equal("ST-0042", TestDb.Rows("SELECT hoc_serviceregno FROM hospital").Rows(0)(0))
        ' One save writes exactly one log row. The dto sets no user code, yet the row records user
        ' ADMN and hospital '01', with type "Parameter Setting" and action "M".
        Dim logged = TestDb.Rows("SELECT apc_module, apc_type, apc_action, us_code, apc_mhcode FROM applog")
        Assert.Equal(1, logged.Rows.Count)
        Assert.Equal("Parameter Setting", logged.Rows(0)("apc_type"))
        Assert.Equal("M", logged.Rows(0)("apc_action"))
        Assert.Equal("ADMN", logged.Rows(0)("us_code"))
        Assert.Equal("01", logged.Rows(0)("apc_mhcode"))
    End Sub

    <Fact>
    Public Sub TextSettingsHoldingAnApostropheAreSavedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("ipparam", "hospital", "applog")
        ' Only the advance description is seeded, and the dto below sets nothing but the hospital
        ' code and that description.
        TestDb.Exec("INSERT INTO ipparam (mh_code, ip_key, ipc_advdesc) VALUES ('01', '1', 'ADVANCE')")
        TestDb.Exec("INSERT INTO hospital (hoc_name) VALUES ('GENERAL HOSPITAL')")
        ' An unescaped apostrophe would end a SQL string literal. Reading the value back unchanged
        ' shows it gets through the save intact.
        Dim settings As New ParameterSettingsDto With {.MH_CODE = "01", .IPC_ADVDESC = "PATIENT'S ADVANCE"}

        Assert.True(New ParameterSettingsBLL().SaveData(settings))

        Assert.Equal("PATIENT'S ADVANCE", New ParameterSettingsBLL().RetrieveparamData("01").Rows(0)("IPC_ADVDESC"))
    End Sub

End Class
