' Maintains the infectious-disease records of patients in an Oracle database over OleDb. It reads
' the active disease master, writes per-patient disease rows, and keeps a summary table
' (pat_dis_status) with one Y/N flag per patient and disease type. InsertInfectiousDisease inserts
' or releases detail rows and then recomputes the 'CN' and 'VL' flags, all in one transaction.
' GetPatientInfectedDiseaseTypes reads those flags back, and GetPatInfectiousDiseaseList reads the
' detail rows. Every method opens its own connection, binds positional "?" parameters, logs
' failures through AppSettings.SaveTextToFile, and returns Nothing or False on error.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Collections.Generic

Public Class InfectiousDiseasesDAL


    ''' <summary>
    ''' Lists diseases whose status is 'Y', optionally narrowed by disease type and by disease code,
    ''' ordered by description. The columns are aliased DisCode, DisDesc, DisType and DSC_STATUS.
    ''' </summary>
    Public Function GetDiseaseList(Optional ByVal _DisesType As String = "", Optional ByVal _DisCode As String = "") As DataTable
        Dim _AppSettings As New AppSettings

        Dim _OleDbConnection As New OleDbConnection()
        Dim _OleDbCommand1 As New OleDbCommand()

        Dim _DataTable As New DataTable()
        Dim SQLstring As String = ""

        Dim _us_code As String
        Try
            _us_code = _AppSettings.GetClinicalUser


            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand1.Connection = _OleDbConnection

            SQLstring = " SELECT DISEASES.DS_CODE as DisCode, "
            SQLstring = SQLstring & "       DISEASES.DSC_DESC as DisDesc, "
            SQLstring = SQLstring & "       DISEASES.DSC_DISEASETYPE as DisType, "
            SQLstring = SQLstring & "       DISEASES.DSC_STATUS"
            SQLstring = SQLstring & "  FROM DISEASES "
            ' NVL maps a NULL status to 'N', so diseases with no status are excluded along with
            ' inactive ones.
            SQLstring = SQLstring & "  WHERE NVL(DISEASES.DSC_STATUS,'N')='Y' "

            ' Each filter appends its marker and its parameter together, which keeps the
            ' positional order right. With both filters, the type binds first and the code second.
            ' An empty or Nothing filter adds neither.
            If Not String.IsNullOrEmpty(_DisesType) Then
                SQLstring = SQLstring & " AND DISEASES.DSC_DISEASETYPE=?"
                _OleDbCommand1.Parameters.AddWithValue("?", _DisesType)
            End If

            If Not String.IsNullOrEmpty(_DisCode) Then
                SQLstring = SQLstring & " AND DISEASES.DS_CODE=?"
                _OleDbCommand1.Parameters.AddWithValue("?", _DisCode)
            End If

            SQLstring = SQLstring & " ORDER BY DSC_DESC "

            _OleDbCommand1.CommandText = SQLstring

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand1.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using
            _OleDbConnection.Close()

            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand1.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Applies a list of disease changes for a patient and then refreshes that patient's type
    ''' flags. A DTO with InfectStat True becomes a new detail row. Any other DTO updates an
    ''' existing row, found by PT_NO, DS_CODE and Ptc_SlNo. Returns True after commit, or False
    ''' after logging and rollback.
    ''' </summary>
    Public Function InsertInfectiousDisease(ByVal ptno As String, ByVal _infecDisesListDto As List(Of InfectiousDiseasesDto)) As Boolean
        Dim _OleDbCommand1 As New OleDbCommand()
        Dim _OleDbConnection1 As New OleDbConnection()
        Dim _OleDbTransaction As OleDbTransaction = Nothing
        Dim _AppSettings As New AppSettings
        Try
            Dim SQLstring As String
            Dim netcovidCnt As Integer
            Dim vulcanCnt As Integer
            Dim netcovidStatusCnt As Integer
            Dim vulcanStatusCnt As Integer
            _OleDbConnection1.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection1.Open()
            _OleDbCommand1.Connection = _OleDbConnection1
            ' The serial lookups, every insert or update, and the flag changes share this
            ' transaction, so a failure part way through the list undoes all earlier rows.
            _OleDbTransaction = _OleDbConnection1.BeginTransaction()
            _OleDbCommand1.Transaction = _OleDbTransaction
            netcovidCnt = 0
            vulcanCnt = 0
            netcovidStatusCnt = 0
            vulcanStatusCnt = 0
            For Each _infecDisesDto As InfectiousDiseasesDto In _infecDisesListDto

                ' The parameter collection is reused for each statement, so it is cleared before
                ' each DTO. Without this, values from the previous DTO would shift the markers.
                _OleDbCommand1.Parameters.Clear()
                If _infecDisesDto.InfectStat Then

                    ' A database function issues the new PTC_SLNO from sysdate and the hospital
                    ' code. The result is written back into the caller's DTO before it is used in
                    ' the insert.
                    SQLstring = " select F_patientdiseasedetl_PTCSLNO (sysdate,?) from dual "
                    _OleDbCommand1.CommandText = SQLstring
                    _OleDbCommand1.Parameters.AddWithValue("?", If(_infecDisesDto.MultiHospitalCode, ""))
                    _infecDisesDto.Ptc_SlNo = _OleDbCommand1.ExecuteScalar
                    _OleDbCommand1.Parameters.Clear()

                    SQLstring = " INSERT INTO PATIENTDISEASEDETL (PT_NO, "
                    SQLstring &= "                                DS_CODE, "
                    SQLstring &= "                                PTC_SLNO, "
                    SQLstring &= "                                VSC_SLNO, "
                    SQLstring &= "                                IP_NO, "
                    SQLstring &= "                                VSC_SLNOUNIQ, "
                    SQLstring &= "                                PTD_STARTDATE, "
                    SQLstring &= "                                DO_CODE, "
                    SQLstring &= "                                US_CODE, "
                    SQLstring &= "                                MH_CODE, "
                    SQLstring &= "                                PTC_REMARKS)"
                    SQLstring &= "     VALUES (?, "
                    _OleDbCommand1.Parameters.AddWithValue("?", If(_infecDisesDto.PtNo, ""))
                    SQLstring &= "             ?, "
                    _OleDbCommand1.Parameters.AddWithValue("?", If(_infecDisesDto.DsCode, ""))
                    SQLstring &= "             ?, "
                    _OleDbCommand1.Parameters.AddWithValue("?", If(_infecDisesDto.Ptc_SlNo, ""))

                    ' An empty optional value is written as the literal '' (NULL in Oracle) with
                    ' no marker, so no parameter is added. This keeps the markers and parameters
                    ' in step.
                    If String.IsNullOrEmpty(_infecDisesDto.VscSlNo) Then
                        SQLstring &= "             '', "
                    Else
                        SQLstring &= "             ?, "
                        _OleDbCommand1.Parameters.AddWithValue("?", _infecDisesDto.VscSlNo)
                    End If

                    If String.IsNullOrEmpty(_infecDisesDto.IpNo) Then
                        SQLstring &= "             '', "
                    Else
                        SQLstring &= "             ?, "
                        _OleDbCommand1.Parameters.AddWithValue("?", _infecDisesDto.IpNo)
                    End If

                    If String.IsNullOrEmpty(_infecDisesDto.VscSlNoUniq) Then
                        SQLstring &= "             '', "
                    Else
                        SQLstring &= "             ?, "
                        _OleDbCommand1.Parameters.AddWithValue("?", _infecDisesDto.VscSlNoUniq)
                    End If
                    ' The start date is embedded as text. The .NET pattern "dd/MM/yyyy hh:mm:ss
                    ' tt" under the invariant culture matches the Oracle mask's 12-hour clock and
                    ' meridian, so 14:05:09 is written as "02:05:09 PM".
                    SQLstring &= "             to_date('" & _infecDisesDto.PtdStartDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"

                    SQLstring &= "             ?, "
                    _OleDbCommand1.Parameters.AddWithValue("?", If(_infecDisesDto.DoCode, ""))
                    SQLstring &= "             ?, "
                    _OleDbCommand1.Parameters.AddWithValue("?", If(_infecDisesDto.UserCode, ""))
                    SQLstring &= "             ?, "
                    _OleDbCommand1.Parameters.AddWithValue("?", If(_infecDisesDto.MultiHospitalCode, ""))
                    SQLstring &= "             ?)"
                    _OleDbCommand1.Parameters.AddWithValue("?", If(_infecDisesDto.DiseaseRemarks, ""))
                Else

                    ' For a DTO that is not infected, the update always rewrites the remarks, and
                    ' sets the release date and releasing user only when a release date is
                    ' present.
                    SQLstring = " UPDATE PATIENTDISEASEDETL SET "

                    ' For a Date, Nothing is the default value (DateTime.MinValue), so this test
                    ' means a release date was supplied.
                    If _infecDisesDto.PtdReleseDate <> Nothing Then
                        ' The releasing user's marker comes first in the statement, so its
                        ' parameter is bound before remarks and the key values.
                        SQLstring &= "    PTD_RELESEDATE = to_date('" & _infecDisesDto.PtdReleseDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'), PTC_RELESEUSCODE =?, "
                        _OleDbCommand1.Parameters.AddWithValue("?", If(_infecDisesDto.PtcReleseUsCode, ""))
                    End If

                    SQLstring &= " PTC_REMARKS=? "
                    _OleDbCommand1.Parameters.AddWithValue("?", If(_infecDisesDto.DiseaseRemarks, ""))

                    ' The update is keyed by patient, disease and serial, so the DTO must carry
                    ' the Ptc_SlNo given when the row was inserted.
                    SQLstring &= " WHERE (PATIENTDISEASEDETL.PT_NO = ?) "
                    _OleDbCommand1.Parameters.AddWithValue("?", If(_infecDisesDto.PtNo, ""))
                    SQLstring &= "       AND (PATIENTDISEASEDETL.DS_CODE = ?) "
                    _OleDbCommand1.Parameters.AddWithValue("?", If(_infecDisesDto.DsCode, ""))
                    SQLstring &= "       AND (PATIENTDISEASEDETL.PTC_SLNO = ?) "
                    _OleDbCommand1.Parameters.AddWithValue("?", If(_infecDisesDto.Ptc_SlNo, ""))
                End If

                _OleDbCommand1.CommandText = SQLstring
                _OleDbCommand1.ExecuteNonQuery()
            Next

            ' Counts this patient's open 'CN' detail rows, meaning rows with no releasing user,
            ' including the rows just written in this transaction.
            SQLstring = " SELECT COUNT(PATIENTDISEASEDETL.DS_CODE) "
            SQLstring &= " FROM PATIENTDISEASEDETL, DISEASES "
            SQLstring &= " WHERE (DISEASES.DS_CODE = PATIENTDISEASEDETL.DS_CODE) "
            SQLstring &= " AND  DISEASES.DSC_DISEASETYPE='CN' "
            SQLstring &= " AND  PATIENTDISEASEDETL.PT_NO=?"
            SQLstring &= " AND  PATIENTDISEASEDETL.PTC_RELESEUSCODE IS NULL "
            _OleDbCommand1.CommandText = SQLstring
            _OleDbCommand1.Parameters.Clear()
            ' The ptno argument, not the PtNo values in the DTOs, is bound once here. It stays in
            ' the collection for the next three counts and both flag statements, each of which has
            ' exactly one marker.
            _OleDbCommand1.Parameters.AddWithValue("?", If(ptno, ""))
            ' ExecuteScalar returns Object, and the count reaches the Integer variable through
            ' VB's implicit conversion.
            netcovidCnt = _OleDbCommand1.ExecuteScalar()

            SQLstring = "SELECT COUNT(*) FROM pat_dis_status where pt_no=? and pdc_distype='CN'"
            _OleDbCommand1.CommandText = SQLstring
            netcovidStatusCnt = _OleDbCommand1.ExecuteScalar()


            SQLstring = " SELECT COUNT(PATIENTDISEASEDETL.DS_CODE) "
            SQLstring &= " FROM PATIENTDISEASEDETL, DISEASES "
            SQLstring &= " WHERE (DISEASES.DS_CODE = PATIENTDISEASEDETL.DS_CODE) "
            SQLstring &= " AND  DISEASES.DSC_DISEASETYPE='VL' "
            SQLstring &= " AND  PATIENTDISEASEDETL.PT_NO=?"
            SQLstring &= " AND  PATIENTDISEASEDETL.PTC_RELESEUSCODE IS NULL "
            _OleDbCommand1.CommandText = SQLstring
            vulcanCnt = _OleDbCommand1.ExecuteScalar()

            SQLstring = "SELECT COUNT(*) FROM pat_dis_status where pt_no=? and pdc_distype='VL'"
            _OleDbCommand1.CommandText = SQLstring
            vulcanStatusCnt = _OleDbCommand1.ExecuteScalar()

            ' Flag rule per type: open rows with an existing status row set it to 'Y'; open rows
            ' with no status row insert one as 'Y'; no open rows with an existing status row set
            ' it to 'N'; no open rows and no status row leave the statement empty and skip it. For
            ' example, releasing the last open 'CN' row gives netcovidCnt 0 and netcovidStatusCnt
            ' 1, so the flag turns 'N'.
            SQLstring = ""
            If netcovidCnt > 0 Then

                If netcovidStatusCnt > 0 Then
                    SQLstring = "UPDATE pat_dis_status SET PDC_STATUS='Y' WHERE PT_NO=? AND pdc_distype='CN'"
                Else
                    SQLstring = " insert into  pat_dis_status(pt_no,pdc_distype,pdc_status)values(?,'CN','Y') "
                End If
            Else
                If netcovidStatusCnt > 0 Then
                    SQLstring = "UPDATE pat_dis_status SET PDC_STATUS='N' WHERE PT_NO=? AND pdc_distype='CN'"
                End If
            End If

            If Not String.IsNullOrEmpty(SQLstring) Then
                _OleDbCommand1.CommandText = SQLstring
                _OleDbCommand1.ExecuteNonQuery()
            End If

            ' The same rule is applied to type 'VL' with its own counts.
            SQLstring = ""
            If vulcanCnt > 0 Then

                If vulcanStatusCnt > 0 Then
                    SQLstring = "UPDATE pat_dis_status SET PDC_STATUS='Y' WHERE PT_NO=? AND pdc_distype='VL'"
                Else
                    SQLstring = " insert into  pat_dis_status(pt_no,pdc_distype,pdc_status)values(?,'VL','Y') "
                End If
            Else
                If vulcanStatusCnt > 0 Then
                    SQLstring = "UPDATE pat_dis_status SET PDC_STATUS='N' WHERE PT_NO=? AND pdc_distype='VL'"
                End If
            End If

            If Not String.IsNullOrEmpty(SQLstring) Then
                _OleDbCommand1.CommandText = SQLstring
                _OleDbCommand1.ExecuteNonQuery()
            End If

            ' The commit happens only after both flags are synced, so detail rows and the summary
            ' flags change together.
            _OleDbTransaction.Commit()

            Return True

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The transaction is Nothing only if the error happened before BeginTransaction, for
            ' example when opening the connection. In that case there is nothing to roll back.
            If _OleDbTransaction IsNot Nothing Then
                If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            End If
            Return False
        Finally
            _OleDbCommand1.Dispose()
            _OleDbConnection1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a patient's disease rows joined to the disease master, with both dates formatted as
    ''' text using the same mask the insert uses. Patwise "Y" limits the rows to unreleased ones,
    ''' and DsType limits them to one disease type.
    ''' </summary>
    Public Function GetPatInfectiousDiseaseList(ByVal ptNo As String, Optional ByVal DsType As String = "", Optional ByVal Patwise As String = "") As DataTable
        Dim _AppSettings As New AppSettings

        Dim _OleDbConnection As New OleDbConnection()
        Dim _OleDbCommand1 As New OleDbCommand()

        Dim _DataTable As New DataTable()
        Dim SQLstring As String = ""

        Dim _us_code As String
        Try
            _us_code = _AppSettings.GetClinicalUser


            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand1.Connection = _OleDbConnection

            SQLstring = " SELECT PATIENTDISEASEDETL.PT_NO as PtNo, "
            SQLstring = SQLstring & "       PATIENTDISEASEDETL.ptc_slno as PtcSlno, "
            SQLstring = SQLstring & "       PATIENTDISEASEDETL.DS_CODE as DsCode, "
            SQLstring = SQLstring & "       DISEASES.DSC_DESC as DsDesc, "
            SQLstring = SQLstring & "       DISEASES.DSC_DISEASETYPE as DsType, "
            SQLstring = SQLstring & "       PATIENTDISEASEDETL.VSC_SLNO as VscSlno, "
            SQLstring = SQLstring & "       PATIENTDISEASEDETL.IP_NO as IpNo, "
            SQLstring = SQLstring & "       PATIENTDISEASEDETL.VSC_SLNOUNIQ as VscSlNoUniq, "
            SQLstring = SQLstring & "       to_char(PATIENTDISEASEDETL.PTD_STARTDATE,'dd/MM/yyyy hh12:mi:ss am') as PtdStartDate, "
            SQLstring = SQLstring & "       to_char(PATIENTDISEASEDETL.PTD_RELESEDATE,'dd/MM/yyyy hh12:mi:ss am') as PtdReleaseDate, "
            SQLstring = SQLstring & "       PATIENTDISEASEDETL.DO_CODE as DoCode, "
            SQLstring = SQLstring & "       PATIENTDISEASEDETL.US_CODE as UsCode, "
            SQLstring = SQLstring & "       PATIENTDISEASEDETL.MH_CODE as MhCode, "
            SQLstring = SQLstring & "       PATIENTDISEASEDETL.PTC_REMARKS as Remarks"
            SQLstring = SQLstring & "  FROM PATIENTDISEASEDETL, DISEASES "
            SQLstring = SQLstring & " WHERE (PATIENTDISEASEDETL.DS_CODE = DISEASES.DS_CODE) "
            SQLstring = SQLstring & " AND PATIENTDISEASEDETL.PT_NO=?"
            _OleDbCommand1.Parameters.AddWithValue("?", If(ptNo, ""))

            ' Patwise is trimmed before the test, so " Y" also selects only rows with no releasing
            ' user. The default "" returns released rows as well.
            If Patwise.Trim() = "Y" Then
                SQLstring = SQLstring & " AND PATIENTDISEASEDETL.PTC_RELESEUSCODE IS NULL"
            End If


            ' This marker always follows the patient marker, so DsType binds second.
            If Not String.IsNullOrEmpty(DsType) Then
                SQLstring = SQLstring & " AND DISEASES.DSC_DISEASETYPE=? "
                _OleDbCommand1.Parameters.AddWithValue("?", DsType)
            End If

            _OleDbCommand1.CommandText = SQLstring

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand1.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using
            _OleDbConnection.Close()

            Return _DataTable

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand1.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the disease types flagged 'Y' for a patient in pat_dis_status. These are the flags
    ''' InsertInfectiousDisease last recomputed, not a live count of detail rows.
    ''' </summary>
    Public Function GetPatientInfectedDiseaseTypes(ByVal ptNo As String) As DataTable
        Dim _AppSettings As New AppSettings

        Dim _OleDbConnection As New OleDbConnection()
        Dim _OleDbCommand1 As New OleDbCommand()

        Dim _DataTable As New DataTable()
        Dim SQLstring As String = ""

        Dim _us_code As String
        Try
            _us_code = _AppSettings.GetClinicalUser

            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand1.Connection = _OleDbConnection

            SQLstring = " SELECT PAT_DIS_STATUS.PT_NO as PtNo, "
            SQLstring = SQLstring & "       PAT_DIS_STATUS.PDC_DISTYPE as DisType, "
            SQLstring = SQLstring & "       PAT_DIS_STATUS.PDC_STATUS as DisStatus"
            SQLstring = SQLstring & "  FROM PAT_DIS_STATUS "
            ' Rows with status 'N' are skipped, so a type whose cases were all released does not
            ' appear.
            SQLstring = SQLstring & "  WHERE PDC_STATUS='Y' "
            SQLstring = SQLstring & "  AND PT_NO=? "
            _OleDbCommand1.Parameters.AddWithValue("?", If(ptNo, ""))

            _OleDbCommand1.CommandText = SQLstring

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand1.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using
            _OleDbConnection.Close()

            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand1.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

End Class
