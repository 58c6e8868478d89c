' Reads and writes the FAPARAM row of finance-interface settings that belongs to the head office
' code held in the web session under "hoCode". GetParameterSettings selects that row through OleDb
' and copies each column onto an FAInterfaceDto, turning Y/N flag columns into Booleans.
' SaveParameterSettings takes such a DTO back and either inserts a new row or updates the existing
' row for the same code, turning the Booleans back into Y/N. Each method opens its own connection
' from AppSettings.GetConnectionString and needs HttpContext.Current to be present. Failures are
' logged through AppSettings.SaveTextToFile and reported as Nothing or False instead of being
' thrown.
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class FAInterfaceDAL

#Region "Parameter settings Starts"

    ''' <summary>
    ''' With no As clause the declared return type is Object, so callers receive either an
    ''' FAInterfaceDto or Nothing and must cast it themselves.
    ''' </summary>
    Public Function GetParameterSettings()
        Dim oAppSettings As New AppSettings
        Dim ocon As New OleDb.OleDbConnection
        Dim ocmd As New OleDb.OleDbCommand
        Dim sqlstr As String = ""
        Dim ds As New DataTable
        ' The DTO is created before the query, so when no row matches the head office code the
        ' caller still gets a DTO holding only default values, not Nothing.
        Dim oDto As New FAInterfaceDto

        Try
            ocon.ConnectionString = oAppSettings.GetConnectionString
            ocon.Open()

            ocmd.Connection = ocon
            ' NVL gives each Y/N flag a default so the GetString calls below never meet a DBNull;
            ' most default to 'N', but PAC_CONSUMPTIONPOST, PAC_INDCARDCOLLECTIONPOST and
            ' PAC_PTAXSEPERATION default to 'Y'. The column order here fixes the ordinals read
            ' below, so adding or moving a column means renumbering every index in the loop.
            sqlstr = " SELECT SL_NO,CUSTOMER_NSCH_CODE,SUPPLIER_NSCH_CODE,NVL(PAC_POSTCOMPLI,'N')PAC_POSTCOMPLI,NVL(PAC_BLKPOSTEDDATA,'N')PAC_BLKPOSTEDDATA, "
            sqlstr += " NVL(PAC_STOREBILL,'N')PAC_STOREBILL,NVL(PAC_CONSUMPTIONPOST,'Y')PAC_CONSUMPTIONPOST,NVL(PAC_INDCARDCOLLECTIONPOST,'Y')PAC_INDCARDCOLLECTIONPOST, "
            sqlstr += " PAN_PUROTHERADJ,PAN_PUROTHERADJCC,PAN_PURCRNOTEAC,PAN_PURCASHDISAC,PAN_ROUNDLIMIT,PAN_ROUNDAC,PAN_CREDITDISPUTE,PAN_CREDITDISCOUNT, "
            sqlstr += " PAN_CREDITCOLLEXTRA,PAN_CREDITTDS,NVL(PAC_GST,'N')PAC_GST,NVL(PAC_PURCHASETAXBASED,'N')PAC_PURCHASETAXBASED,NVL(PAC_PTAXSEPERATION,'Y')PAC_PTAXSEPERATION, "
            sqlstr += " PAN_IPCASHTEMPAC,PAN_EXTRADIS,PAN_TCSAC,PAC_PHNSAC,PAN_SERVICETAX,PAN_EDCESS,PAN_SHEDCESS,PAN_OPADVANCE,PAN_OPCASHTEMPAC, "
            sqlstr += " PAN_COLLSERVICETAX,PAN_COLLEDCESS,PAN_COLLSHEDCESS,PAC_LABIPCRAC,PAC_LABOPCRAC FROM FAPARAM WHERE MH_CODE =? "
            ocmd.CommandText = sqlstr
            ' OleDb binds ? placeholders by position, so the name given here is only a label for
            ' the one ? in the WHERE clause.
            ocmd.Parameters.AddWithValue("MH_CODE", Convert.ToString(HttpContext.Current.Session("hoCode")))

            Using flddr As OleDb.OleDbDataReader = ocmd.ExecuteReader
                ' If several rows share the code, each pass overwrites the same DTO and the last
                ' row read wins.
                While flddr.Read()
                    oDto.slno = flddr.GetValue(0)
                    If flddr.IsDBNull(1) = False Then oDto.CustomerNschCode = flddr.GetValue(1)
                    If flddr.IsDBNull(2) = False Then oDto.SupplierNschCode = flddr.GetValue(2)
                    ' Only an exact uppercase "Y" gives True; any other text, including lowercase
                    ' "y", gives False.
                    oDto.postcompli = IIf(flddr.GetString(3) = "Y", True, False)
                    oDto.blkposteddata = IIf(flddr.GetString(4) = "Y", True, False)
                    oDto.GRNstorebill = IIf(flddr.GetString(5) = "Y", True, False)
                    oDto.Consumptionpost = IIf(flddr.GetString(6) = "Y", True, False)
                    oDto.Indcardcollectionpost = IIf(flddr.GetString(7) = "Y", True, False)
                    If flddr.IsDBNull(8) = False Then oDto.purOtherAdj = flddr.GetValue(8)
                    If flddr.IsDBNull(9) = False Then oDto.purOtherAdjcc = flddr.GetValue(9)
                    If flddr.IsDBNull(10) = False Then oDto.Purcrnoteac = flddr.GetValue(10)
                    If flddr.IsDBNull(11) = False Then oDto.Purcashdisac = flddr.GetValue(11)
                    ' roundlimit is read with GetDecimal, so the column must come back as a
                    ' decimal-compatible type; the other columns go through GetValue and rely on
                    ' conversion to the property's type.
                    If flddr.IsDBNull(12) = False Then oDto.roundlimit = flddr.GetDecimal(12)
                    If flddr.IsDBNull(13) = False Then oDto.roundac = flddr.GetValue(13)
                    If flddr.IsDBNull(14) = False Then oDto.creditdispute = flddr.GetValue(14)
                    If flddr.IsDBNull(15) = False Then oDto.creditdiscount = flddr.GetValue(15)
                    If flddr.IsDBNull(16) = False Then oDto.creditcollextra = flddr.GetValue(16)
                    If flddr.IsDBNull(17) = False Then oDto.credittds = flddr.GetValue(17)
                    ' The PAC_GST column is stored in the GstInSeparateAC property, so the column
                    ' and property names differ here.
                    oDto.GstInSeparateAC = IIf(flddr.GetString(18) = "Y", True, False)
                    oDto.PurchaseTaxbased = IIf(flddr.GetString(19) = "Y", True, False)
                    oDto.ptaxseperation = IIf(flddr.GetString(20) = "Y", True, False)
                    If flddr.IsDBNull(21) = False Then oDto.ipcashtempac = flddr.GetValue(21)
                    If flddr.IsDBNull(22) = False Then oDto.extradis = flddr.GetValue(22)
                    If flddr.IsDBNull(23) = False Then oDto.tcsac = flddr.GetValue(23)
                    If flddr.IsDBNull(24) = False Then oDto.phnsac = flddr.GetValue(24)
                    If flddr.IsDBNull(25) = False Then oDto.servicetax = flddr.GetValue(25)
                    If flddr.IsDBNull(26) = False Then oDto.edcess = flddr.GetValue(26)
                    If flddr.IsDBNull(27) = False Then oDto.shedcess = flddr.GetValue(27)
                    If flddr.IsDBNull(28) = False Then oDto.Opadvance = flddr.GetValue(28)
                    If flddr.IsDBNull(29) = False Then oDto.opcashtempac = flddr.GetValue(29)
                    If flddr.IsDBNull(30) = False Then oDto.collservicetax = flddr.GetValue(30)
                    If flddr.IsDBNull(31) = False Then oDto.colledcess = flddr.GetValue(31)
                    If flddr.IsDBNull(32) = False Then oDto.collshedcess = flddr.GetValue(32)
                    If flddr.IsDBNull(33) = False Then oDto.labipcrac = flddr.GetValue(33)
                    If flddr.IsDBNull(34) = False Then oDto.labopcrac = flddr.GetValue(34)

                End While
            End Using
            ' Closing here covers the success path; the Finally block disposes the command and
            ' connection on every path.
            ocon.Close()
            Return oDto
        Catch ex As Exception
            ' The log text includes the request's raw URL, which needs a live HTTP request; the
            ' method then returns Nothing, so callers must test for it before casting.
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the insert or update ran without an exception; the number of rows affected
    ''' is not checked.
    ''' </summary>
    Public Function SaveParameterSettings(ByVal _param As FAInterfaceDto) As Boolean
        Dim oAppSettings As New AppSettings
        Dim ocon As New OleDb.OleDbConnection
        Dim ocmd As New OleDb.OleDbCommand
        Dim sqlstr As String = ""
        Dim sno As Integer = 0

        Try
            ocon.ConnectionString = oAppSettings.GetConnectionString
            ocon.Open()
            ocmd.Connection = ocon
            ' Looks up the serial number of the row for this head office code, which decides
            ' between insert and update.
            sqlstr = " SELECT SL_NO FROM FAPARAM WHERE MH_CODE= ? "
            ocmd.CommandText = sqlstr
            ocmd.Parameters.AddWithValue("MH_CODE", Convert.ToString(HttpContext.Current.Session("hoCode")))
            ' ExecuteScalar gives Nothing when no row matches and DBNull when the row's SL_NO is
            ' null; the test below sends both cases to the insert path.
            Dim existingSlno As Object = ocmd.ExecuteScalar
            ' Clearing the parameters lets the next-number query, which has no placeholder, run
            ' without one, and lets the single MH_CODE parameter be added again before whichever
            ' statement is built.
            ocmd.Parameters.Clear()

            If IsNothing(existingSlno) OrElse IsDBNull(existingSlno) Then
                ' The next serial number is one more than the highest SL_NO across all head
                ' offices, or 1 on an empty table; for example, rows with SL_NO 3 and 7 give 8.
                sqlstr = " SELECT NVL(MAX(SL_NO + 1),1)SLNO FROM FAPARAM "
                ocmd.CommandText = sqlstr
                ' The scalar result is converted implicitly to Integer.
                sno = ocmd.ExecuteScalar
                With _param
                    sqlstr = " INSERT INTO FAPARAM (SL_NO,MH_CODE,CUSTOMER_NSCH_CODE,SUPPLIER_NSCH_CODE,PAC_POSTCOMPLI, "
                    sqlstr += " PAC_BLKPOSTEDDATA,PAC_STOREBILL,PAC_CONSUMPTIONPOST,PAC_INDCARDCOLLECTIONPOST, "
                    sqlstr += " PAN_PUROTHERADJ,PAN_PUROTHERADJCC,PAN_PURCRNOTEAC,PAN_PURCASHDISAC,PAN_ROUNDLIMIT,"
                    sqlstr += " PAN_ROUNDAC,PAN_CREDITDISPUTE,PAN_CREDITDISCOUNT,PAN_CREDITCOLLEXTRA,PAN_CREDITTDS, "
                    sqlstr += " PAC_GST,PAC_PURCHASETAXBASED,PAC_PTAXSEPERATION,PAN_IPCASHTEMPAC,PAN_EXTRADIS,PAN_TCSAC, "
                    sqlstr += " PAC_PHNSAC,PAN_SERVICETAX,PAN_EDCESS,PAN_SHEDCESS,PAN_OPADVANCE,PAN_OPCASHTEMPAC, "
                    sqlstr += " PAN_COLLSERVICETAX,PAN_COLLEDCESS,PAN_COLLSHEDCESS,PAC_LABIPCRAC,PAC_LABOPCRAC ) "
                    ' Only MH_CODE is a placeholder; every other value, SL_NO and the account
                    ' columns included, is written as a quoted text literal and left for the
                    ' database to convert to the column type.
                    sqlstr += " VALUES ('" & sno & "',?,'" & .CustomerNschCode & "','" & .SupplierNschCode & "',"
                    ' Booleans become "Y" or "N", the reverse of the mapping in
                    ' GetParameterSettings.
                    sqlstr += " '" & IIf(.postcompli = True, "Y", "N") & "','" & IIf(.blkposteddata = True, "Y", "N") & "','" & IIf(.GRNstorebill = True, "Y", "N") & "','" & IIf(.Consumptionpost = True, "Y", "N") & "','" & IIf(.Indcardcollectionpost = True, "Y", "N") & "', "
                    ' roundlimit is turned into text by string concatenation, so its number format
                    ' follows the current culture.
                    sqlstr += "'" & .purOtherAdj & "','" & .purOtherAdjcc & "','" & .Purcrnoteac & "','" & .Purcashdisac & "','" & .roundlimit & "','" & .roundac & "',"
                    sqlstr += " '" & .creditdispute & "','" & .creditdiscount & "','" & .creditcollextra & "','" & .credittds & "','" & IIf(.GstInSeparateAC = True, "Y", "N") & "',"
                    sqlstr += "'" & IIf(.PurchaseTaxbased = True, "Y", "N") & "','" & IIf(.ptaxseperation = True, "Y", "N") & "','" & .ipcashtempac & "','" & .extradis & "','" & .tcsac & "','" & .phnsac & "',"
                    sqlstr += "'" & .servicetax & "','" & .edcess & "','" & .shedcess & "','" & .Opadvance & "','" & .opcashtempac & "','" & .collservicetax & "',"
                    sqlstr += "'" & .colledcess & "','" & .collshedcess & "','" & .labipcrac & "','" & .labopcrac & "') "
                End With
            Else
                ' The update keeps the serial number found by the lookup rather than taking a new
                ' one.
                sno = existingSlno
                With _param
                    sqlstr = " Update FAPARAM SET CUSTOMER_NSCH_CODE='" & .CustomerNschCode & "', "
                    sqlstr = sqlstr & " SUPPLIER_NSCH_CODE ='" & .SupplierNschCode & "' ,"
                    sqlstr = sqlstr & " PAC_POSTCOMPLI = '" & IIf(.postcompli = True, "Y", "N") & "',"
                    sqlstr = sqlstr & " PAC_BLKPOSTEDDATA= '" & IIf(.blkposteddata = True, "Y", "N") & "',"
                    sqlstr = sqlstr & " PAC_STOREBILL='" & IIf(.GRNstorebill = True, "Y", "N") & "',"
                    sqlstr = sqlstr & " PAC_CONSUMPTIONPOST='" & IIf(.Consumptionpost = True, "Y", "N") & "',"
                    sqlstr = sqlstr & " PAC_INDCARDCOLLECTIONPOST='" & IIf(.Indcardcollectionpost = True, "Y", "N") & "',"
                    sqlstr = sqlstr & " PAN_PUROTHERADJ='" & .purOtherAdj & "',"
                    sqlstr = sqlstr & " PAN_PUROTHERADJCC='" & .purOtherAdjcc & "',"
                    sqlstr = sqlstr & " PAN_PURCRNOTEAC='" & .Purcrnoteac & "',"
                    sqlstr = sqlstr & " PAN_PURCASHDISAC='" & .Purcashdisac & "',"
                    sqlstr = sqlstr & " PAN_ROUNDLIMIT='" & .roundlimit & "',"
                    sqlstr = sqlstr & " PAN_ROUNDAC='" & .roundac & "',"
                    sqlstr = sqlstr & " PAN_CREDITDISPUTE='" & .creditdispute & "',"
                    sqlstr = sqlstr & " PAN_CREDITDISCOUNT='" & .creditdiscount & "',"
                    sqlstr = sqlstr & " PAN_CREDITCOLLEXTRA='" & .creditcollextra & "', "
                    sqlstr = sqlstr & " PAN_CREDITTDS='" & .credittds & "',"
                    sqlstr = sqlstr & " PAC_GST='" & IIf(.GstInSeparateAC = True, "Y", "N") & "',"
                    sqlstr = sqlstr & " PAC_PURCHASETAXBASED='" & IIf(.PurchaseTaxbased = True, "Y", "N") & "',"
                    sqlstr = sqlstr & " PAC_PTAXSEPERATION='" & IIf(.ptaxseperation = True, "Y", "N") & "',"
                    sqlstr = sqlstr & " PAN_IPCASHTEMPAC='" & .ipcashtempac & "',"
                    sqlstr = sqlstr & " PAN_EXTRADIS='" & .extradis & "',"
                    sqlstr = sqlstr & " PAN_TCSAC='" & .tcsac & "',"
                    sqlstr = sqlstr & " PAC_PHNSAC='" & .phnsac & "',"
                    sqlstr = sqlstr & " PAN_SERVICETAX='" & .servicetax & "',"
                    sqlstr = sqlstr & " PAN_EDCESS='" & .edcess & "',"
                    sqlstr = sqlstr & " PAN_SHEDCESS='" & .shedcess & "',"
                    sqlstr = sqlstr & " PAN_OPADVANCE='" & .Opadvance & "',"
                    sqlstr = sqlstr & " PAN_OPCASHTEMPAC='" & .opcashtempac & "',"
                    sqlstr = sqlstr & " PAN_COLLSERVICETAX='" & .collservicetax & "',"
                    sqlstr = sqlstr & " PAN_COLLEDCESS='" & .colledcess & "',"
                    sqlstr = sqlstr & " PAN_COLLSHEDCESS='" & .collshedcess & "',"
                    sqlstr = sqlstr & " PAC_LABIPCRAC='" & .labipcrac & "',"
                    sqlstr = sqlstr & " PAC_LABOPCRAC='" & .labopcrac & "' "
                    ' Matching both SL_NO and the head office code limits the update to the row
                    ' found by the lookup; the ? here is the statement's only placeholder.
                    sqlstr = sqlstr & " WHERE SL_NO='" & sno & "' AND MH_CODE=?"
                End With
            End If
            ocmd.CommandText = sqlstr
            ' This one parameter serves both branches, because each built statement contains
            ' exactly one ?, for MH_CODE.
            ocmd.Parameters.AddWithValue("MH_CODE", Convert.ToString(HttpContext.Current.Session("hoCode")))
            ocmd.ExecuteNonQuery()
            ocon.Close()
            Return True
        Catch ex As Exception
            ' Any failure, whether in the lookup, the number query or the final statement, is
            ' logged and reported as False.
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' The Finally block runs after either Return, so the command and connection are
            ' disposed on both success and failure.
            ocmd.Dispose()
            ocon.Dispose()
        End Try

    End Function
#End Region
End Class
