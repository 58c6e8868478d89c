' Builds a patient's shift-tracking history for an inpatient number over a date range by reading
' master shift rows and, for each one, its detail rows. One OleDb connection and command serve the
' master query and every detail query. The results are mapped into NSPatientTrackingEntryDto
' objects, and each gets a NSPatShiftPostDetl list. ConvertToDate turns the formatted date strings
' from the queries back into Date values.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Globalization


Public Class NSPatientTrackingViewDAL

    ''' <summary>
    ''' Returns an empty list when no master rows match and Nothing when any step throws, so callers
    ''' must tell those two cases apart.
    ''' </summary>
    Public Function GetNSPatientTrackingEntryDtoList(ByVal _IpNo As String, ByVal _frmDate As Date, ByVal _toDate As Date) As List(Of NSPatientTrackingEntryDto)
        Dim appSettings As AppSettings = New AppSettings
        Dim OraCmd As OleDbCommand = New OleDbCommand
        Dim OraConn As OleDbConnection = New OleDbConnection
        Dim dt1 As DataTable = New DataTable
        Dim dt2 As DataTable = New DataTable
        Dim StrQuery As String = ""
        Try
            OraConn.ConnectionString = appSettings.GetConnectionString
            OraConn.Open()
            OraCmd.Connection = OraConn
            StrQuery = " SELECT IPSHIFTPOSMST.SMN_SLNO as SMSlno, "
            StrQuery += "       IPSHIFTPOSMST.IP_NO as IpNo, "
            StrQuery += "       IPSHIFTPOSMST.BD_CODE as BdCode, "
            StrQuery += "       BED.BDC_NO as BdNo, "
            StrQuery += "       IPSHIFTPOSMST.DO_CODE as DoCode, "
            StrQuery += "       DOCTOR.DOC_NAME as DocName, "
            ' Renders a 12-hour time with an am/pm marker so the text lines up with the
            ' "dd/MM/yyyy hh:mm:ss tt" pattern used when the rows are read back.
            StrQuery += "       to_char(IPSHIFTPOSMST.SMD_OUTDATE,'dd/MM/yyyy hh:mi:ss am') as SMOutDate, "
            StrQuery += "       IPSHIFTPOSMST.SMC_OUT as SMOut, "
            StrQuery += "       IPSHIFTPOSMST.SMC_OUTREASON as SMOutReason,SMC_INREASON inReason, "
            StrQuery += "       IPSHIFTPOSMST.SMC_INOUTSTATUS as SMInOutStatus, "
            ' nvl turns a missing in-date into a single space, so this column never comes back as
            ' DBNull.
            StrQuery += "       nvl(to_char(IPSHIFTPOSMST.SMD_INDATE,'dd/MM/yyyy hh:mi:ss am'),' ') as SMIndate, "
            StrQuery += "       IPSHIFTPOSMST.SMD_BEDCHANGED as SMbedChanged "
            StrQuery += " FROM IPSHIFTPOSMST, DOCTOR, BED "
            StrQuery += " WHERE (IPSHIFTPOSMST.BD_CODE = BED.BD_CODE) "
            StrQuery += " AND (IPSHIFTPOSMST.DO_CODE = DOCTOR.DO_CODE) "
            StrQuery += " AND IPSHIFTPOSMST.IP_NO = ?"
            ' trunc drops the time of day and BETWEEN includes both ends. With a from date and to
            ' date of 01/03/2024, every out-date during that day matches.
            StrQuery += " AND trunc(IPSHIFTPOSMST.SMD_OUTDATE) BETWEEN to_date('" & _frmDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and to_date('" & _toDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            StrQuery += " ORDER BY SMD_OUTDATE"
            OraCmd.CommandText = StrQuery
            ' OleDb binds parameters by position, so the name is ignored. A Nothing IP number is
            ' sent as an empty string.
            OraCmd.Parameters.AddWithValue("?", If(_IpNo, String.Empty))
            dt1 = New DataTable
            Using drCommand As OleDbDataReader = OraCmd.ExecuteReader
                dt1.Load(drCommand)
            End Using
            ' The same command is reused for the detail queries, which have no placeholders.
            ' Clearing the parameters keeps the IP number from being carried into them.
            OraCmd.Parameters.Clear()


            If dt1.Rows.Count > 0 Then
                Dim nsPatTrackDtoList As List(Of NSPatientTrackingEntryDto) = New List(Of NSPatientTrackingEntryDto)
                For Each dr1 As DataRow In dt1.Rows
                    Dim nsPatTrackDto As NSPatientTrackingEntryDto = New NSPatientTrackingEntryDto

                    With nsPatTrackDto
                        ' The serial number is kept as Int64 because it is later joined into the
                        ' detail query to fetch this row's children.
                        .ShiftMastSlNo = Convert.ToInt64(dr1("SMSlno"))
                        .IpNo = dr1("IpNo")
                        .BedCode = dr1("BdCode")
                        .BedNo = dr1("BdNo")
                        .DocCode = dr1("DoCode")
                        ' If the text does not parse, TryParseExact sets ShiftMastOutDate to
                        ' Date.MinValue and the result flag is ignored.
                        ConvertToDate(dr1("SMOutDate").ToString, .ShiftMastOutDate, "dd/MM/yyyy hh:mm:ss tt")
                        .ShiftMastOut = dr1("SMOut")
                        If Not IsDBNull(dr1("SMOutReason")) Then .ShiftMastOutReason = dr1("SMOutReason")
                        If Not IsDBNull(dr1("inReason")) Then .ShiftMastinReason = dr1("inReason")
                        .ShiftMastInOutStatus = dr1("SMInOutStatus")
                        ' The check still passes for the single-space value. Splitting " " gives
                        ' one part, so reading sSplitDate(1) throws and ConvertToDate returns
                        ' False with shiftMastInDate left unchanged.
                        If Not IsDBNull(dr1("SMIndate")) Then ConvertToDate(dr1("SMIndate").ToString, .shiftMastInDate, "dd/MM/yyyy hh:mm:ss tt")
                        If Not IsDBNull(dr1("SMbedChanged")) Then .ShiftMastBedChanged = Convert.ToChar(dr1("SMbedChanged"))

                        StrQuery = " SELECT IPSHIFTPOSDET.SMN_SLNO as SMSlno, "
                        StrQuery += "       IPSHIFTPOSDET.SMN_CNT as SDCnt, "
                        StrQuery += "       IPSHIFTPOSDET.SLN_SLNO as LocSlNo, "
                        StrQuery += "       IPSHIFTLOCATION.SLC_DESC as SDLocDesc, "
                        StrQuery += "       IPSHIFTPOSDET.SDC_CHECKIN as SDCheckIn, "
                        StrQuery += "       to_char(IPSHIFTPOSDET.SDD_ENTDATE,'dd/MM/yyyy hh:mi:ss am') as SDEntrDate "
                        StrQuery += "  FROM IPSHIFTPOSDET, IPSHIFTLOCATION "
                        StrQuery += " WHERE (IPSHIFTPOSDET.SLN_SLNO = IPSHIFTLOCATION.SLN_SLNO) "
                        ' Runs one detail query per master row, filtered by the serial number just
                        ' read.
                        StrQuery += " AND IPSHIFTPOSDET.SMN_SLNO =" & .ShiftMastSlNo

                        OraCmd.CommandText = StrQuery
                        dt2 = New DataTable
                        ' The reader is disposed before the next ExecuteReader, which lets the
                        ' shared command and connection be reused on the next pass of the loop.
                        Using drCommand As OleDbDataReader = OraCmd.ExecuteReader
                            dt2.Load(drCommand)
                        End Using
                        For Each dr2 As DataRow In dt2.Rows
                            Dim nsShiftDetl As NSPatShiftPostDetl = New NSPatShiftPostDetl
                            nsShiftDetl.ShiftDetlCnt = dr2("SDCnt")
                            nsShiftDetl.LocSlNo = dr2("LocSlNo")
                            nsShiftDetl.LocDesc = dr2("SDLocDesc")
                            If Not IsDBNull(dr2("SDCheckIn")) Then nsShiftDetl.ShidtDetlCheckIn = dr2("SDCheckIn")
                            ConvertToDate(dr2("SDEntrDate"), nsShiftDetl.ShiftDetlEntDate, "dd/MM/yyyy hh:mm:ss tt")
                            .ShiftDetlList.Add(nsShiftDetl)
                        Next
                    End With
                    nsPatTrackDtoList.Add(nsPatTrackDto)
                    ' For a bed change, the current bed comes from the inpatient record. Rows(0)
                    ' assumes that lookup returns a row. An empty table throws, and the method
                    ' then returns Nothing.
                    If nsPatTrackDto.ShiftMastBedChanged = "Y" Then
                        Dim ipsvc As InPatientDAL = New InPatientDAL
                        Dim dt As DataTable = New DataTable
                        dt = ipsvc.GetInPatientInfo(nsPatTrackDto.IpNo)
                        nsPatTrackDto.NewBedCode = dt.Rows(0)("BedCode")
                        nsPatTrackDto.NewBedNo = dt.Rows(0)("BedNo")
                    End If
                Next

                Return nsPatTrackDtoList

            Else
                Dim nsPatTrackDtoList As List(Of NSPatientTrackingEntryDto) = New List(Of NSPatientTrackingEntryDto)
                Return nsPatTrackDtoList
            End If


        Catch ex As Exception
            ' The log entry uses the current request URL, so this handler relies on an HTTP
            ' context being present.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on every path, including both returns and the failure path, so the command and
            ' connection are released.
            OraCmd.Dispose()
            OraConn.Dispose()
        End Try

    End Function


    'Converts String values to Date values in dd/MM/yyyy format
    Public Function ConvertToDate(ByVal sDate As String, ByRef dReturnDate As Date, Optional ByVal sDateFormat As String = "dd/MM/yyyy") As Boolean
        ' Any exception in splitting or padding is caught below and reported as False.
        Try
            'Replace "-" with "/"
            sDate = sDate.Replace("-", "/")

            'Retrieve only day and month information from date value
            Dim sSplitDate As String() = sDate.Split("/"c)
            ' Exact parsing needs two-digit day and month, so single digits are padded. For
            ' example, "5-3-2024 10:15:00 AM" becomes "05/03/2024 10:15:00 AM".
            If (sSplitDate(0).Length = 1) Then
                sDate = "0" & sSplitDate(0) & "/"
            Else
                sDate = sSplitDate(0) & "/"
            End If

            ' Input with fewer than three parts throws at this index or at the next step and ends
            ' as False.
            If (sSplitDate(1).Length = 1) Then
                sDate = sDate & "0" & sSplitDate(1) & "/"
            Else
                sDate = sDate & sSplitDate(1) & "/"
            End If

            ' The third part carries the year plus any time text, and it is appended unchanged.
            sDate = sDate & sSplitDate(2)
            ' On success dReturnDate holds the parsed value. On failure TryParseExact sets it to
            ' Date.MinValue.
            If DateTime.TryParseExact(sDate, sDateFormat, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, dReturnDate) = True Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
