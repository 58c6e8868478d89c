' Reads and writes department consumption records and per-item reorder levels. Each method opens
' its own OleDb connection from AppSettings, builds Oracle SQL text with single quotes doubled,
' and disposes the command and connection in Finally. The serial-number writer and the two reorder
' writers run inside a transaction and return True or False. The three readers load a DataReader
' into a DataTable and return Nothing on error. Session state sets scope: the indent outlet code
' filters history, and the module code picks which session outlet owns the reorder rows.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web

Partial Public Class IndentDAL

    ''' <summary>
    ''' Stores the given serial number against the current calendar year in LASTSLNO, creating that
    ''' year's row when none exists. On any exception it rolls back, logs and returns False.
    ''' </summary>
    Public Function UpdateLastSlno(ByVal Dec_slno As String) As Boolean


        Dim _AppSettings As AppSettings = New AppSettings


        ' Declared without a value so the Catch block can test it; it stays Nothing when the
        ' failure comes before BeginTransaction, for example when opening the connection fails.
        Dim _Oledbtran As OleDbTransaction
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim Con As OleDbConnection = New OleDbConnection
        Dim sQuerystring As String = ""

        Try

            Con.ConnectionString = _AppSettings.GetConnectionString

            Con.Open()
            cmd.Connection = Con
            ' The transaction must also be assigned to the command, because OleDb refuses to
            ' execute a command on a connection that has a pending transaction unless the command
            ' carries it.
            _Oledbtran = Con.BeginTransaction
            cmd.Transaction = _Oledbtran

            ' The year key is DateTime.Now.Year written as text, so the first call in a new year
            ' targets a new row. The trimmed serial has its quotes doubled, so a value such as O'1
            ' is stored as O'1.
            sQuerystring = "update LASTSLNO set LAN_DECSLNO='" & Replace(Dec_slno.Trim, "'", "''") & "' where  LA_YEAR='" & DateTime.Now.Year & "'"
            cmd.CommandText = sQuerystring
            Dim scount As Integer = cmd.ExecuteNonQuery()
            If scount = 0 Then
                sQuerystring = "insert into LASTSLNO(LA_YEAR,LAN_DECSLNO) values('" & DateTime.Now.Year & "','" & Replace(Dec_slno.Trim, "'", "''") & "')"
                cmd.CommandText = sQuerystring
            End If
            cmd.ExecuteNonQuery()
            ' Commit is reached only after the write has run without throwing; any earlier
            ' exception jumps to the rollback.
            _Oledbtran.Commit()
            Con.Close()
            Return True
        Catch _Exception As Exception
            ' Rollback transaction 
            If _Oledbtran IsNot Nothing Then _Oledbtran.Rollback()
            ' The log message includes HttpContext.Current.Request.RawUrl, so this logging expects
            ' to run inside a web request.
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " + _Exception.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, _Exception, "", "")
            Return False
        Finally
            ' Finally runs after the Return statements as well, and disposing the connection also
            ' closes it when the Close call was skipped.
            cmd.Dispose()
            Con.Dispose()

        End Try

    End Function


    ''Added on 19-Feb-2018
    Public Function GetStockConsumHistory(ByVal Fdate As Date, ByVal Tdate As Date, ByVal type As String, Optional ByVal DocId As String = "", Optional Ptno As String = "") As DataTable
        ' Lists the consumption headers dated between Fdate and Tdate for the current indent
        ' outlet, one row per header, newest first. Type "P" keeps only headers linked to a
        ' patient and adds the patient number and name; any other type returns blank patient
        ' columns. A non-empty DocId narrows the list to one document number, and a non-empty Ptno
        ' narrows it to one patient.
        Dim _AppSettings As AppSettings = New AppSettings
        Dim Con As OleDbConnection = New OleDbConnection
        Dim Cmd As OleDbCommand = New OleDbCommand
        Dim _DSReport As DataTable = New DataTable
        Dim _Str As String = ""
        Dim sCurdatename As String = ""

        Try

            Con.ConnectionString = _AppSettings.GetConnectionString
            Con.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            Cmd.Connection = Con
            ' PARTITION BY 1 puts every row into one partition, so slno runs from 1 to n across
            ' the whole result in descending date order.
            _Str = "SELECT ROW_NUMBER () "
            _Str &= "          OVER (PARTITION BY 1 ORDER BY DEPTCONSUMPTIONmast.DED_DATE DESC) "
            _Str &= "          slno, "
            _Str &= "       DEPTCONSUMPTIONmast.DEC_NO, "
            _Str &= "       DEPTCONSUMPTIONmast.DEC_SLNO, "
            _Str &= "     to_char(DEPTCONSUMPTIONmast.DED_DATE , 'dd/mm/yyyy') DED_DATE , initcap(users.usc_name) usc_name,NVL(DEC_CANCEL,'N') ReqCancel,"
            ' For Y/N marks, taking the max over the header's detail lines, with nulls read as
            ' 'N', gives 'Y' when any line is marked 'Y' and 'N' when none is, because 'Y' sorts
            ' after 'N'.
            _Str &= "(Select Max(Nvl(Dcc_Mark,'N')) Dcc_Mark From Deptconsumptiondetl Where Dec_Slno = Deptconsumptionmast.Dec_Slno) Dcc_Mark "

            ' On a central hospital the clinic name comes from Multihospital through the header's
            ' DEC_MHCODE; otherwise it is the name from the hospital table.
            If GetHospitalSettings.CentralHospital = True Then
                _Str &= " ,(Select Initcap(Mhc_Desc) Mhc_Desc From Multihospital Where Mh_Code =DEC_MHCODE) clinic"
            Else
                _Str &= ",( Select Initcap(HOC_NAME) Mhc_Desc From hospital )clinic "
            End If
            If type = "P" Then
                _Str &= ",DEPTCONSUMPTIONmast.pt_no ,  initcap((select sac_alias from salutation where salutation.sa_code = patient.sa_code) || ' . ' || patient.ptc_ptname) pname "
            Else
                ' Empty placeholder columns keep pt_no and pname present in both variants, so
                ' callers can read them without checking the type.
                _Str &= " , '' pt_no , ''  pname,'' CSSD  "
            End If
            _Str &= "  FROM DEPTCONSUMPTIONmast , users "
            If type = "P" Then
                _Str &= " , patient  "
            End If
            ' Fdate is widened to 00:00:00 and Tdate to 23:59:59, so passing the same date for
            ' both covers that whole day. InvariantCulture keeps the dd/MM/yyyy text in line with
            ' the Oracle mask whatever the server culture.
            _Str &= " WHERE ded_date >= "
            _Str &= "          TO_DATE ('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "  00:00:00', "
            _Str &= "                   'dd/MM/yyyy hh24:mi:ss') "
            _Str &= "       AND ded_date <= "
            _Str &= "              TO_DATE ('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "  23:59:59', "
            _Str &= "                       'dd/MM/yyyy hh24:mi:ss') "
            _Str &= " and DEPTCONSUMPTIONmast.us_code =users.us_code   "


            If type = "P" Then
                _Str &= " and  DEPTCONSUMPTIONmast.pt_no is not null   "
                _Str &= " and patient.pt_no =DEPTCONSUMPTIONmast.pt_no "
            End If

            ' Ptno has an effect only when type is "P"; for other types it is ignored.
            If type = "P" AndAlso Ptno <> "" Then
                _Str &= " and DEPTCONSUMPTIONmast.pt_no = '" & Replace(Ptno, "'", "''") & "' "
            End If

            If DocId <> "" Then
                _Str &= "       AND DEC_NO = '" & Replace(DocId, "'", "''") & "' "
            End If
            ' The outlet comes from session key IndentOutletCode. CStr of a missing value gives an
            ' empty string, which Oracle treats as NULL, so the comparison then matches no rows.
            _Str = _Str & " and ou_code ='" & Replace(CStr(System.Web.HttpContext.Current.Session("IndentOutletCode")), "'", "''") & "'  "
            Cmd.CommandText = _Str
            ' Load takes both the rows and the column schema from the reader, so no matching rows
            ' gives an empty table rather than Nothing.
            Using _DataReader As OleDbDataReader = Cmd.ExecuteReader()
                _DSReport.Load(_DataReader)
            End Using
            Con.Close()
            Return _DSReport
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing means a logged failure, which callers can tell apart from an empty result.
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function


    'added on 20-02-2018


    Public Function GetHistoryDetails(ByVal _Decslno As String) As DataTable
        ' Returns the item lines of one consumption, identified by DEC_SLNO, with category, batch,
        ' consumed and loose quantities, numbered newest first. Both joins are inner, so a line
        ' whose item has no meddesc row, or whose item has no medcategory row, is left out.
        Dim _AppSettings As AppSettings = New AppSettings
        Dim Con As OleDbConnection = New OleDbConnection
        Dim Cmd As OleDbCommand = New OleDbCommand
        Dim _DSReport As DataTable = New DataTable
        Dim _Str As String = ""
        Dim sCurdatename As String = ""
        Try
            Con.ConnectionString = _AppSettings.GetConnectionString
            Con.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            Cmd.Connection = Con


            _Str += "SELECT ROW_NUMBER () "
            _Str += "          OVER (PARTITION BY 1 ORDER BY DEPTCONSUMPTIONDETL.DED_DATE DESC) "
            _Str += "          slno, "
            _Str += "       INITCAP (medcategory.mcc_desc) mcc_desc, "
            _Str += "       medcategory.mc_code, "
            _Str += "       itc_batchno batch, "
            _Str += "       DEPTCONSUMPTIONdetl.DEC_NO, "
            _Str += "       DEPTCONSUMPTIONdetl.DEC_SLNO, "
            _Str += "      to_char( DEPTCONSUMPTIONDETL.DED_DATE ,'dd/mm/yyyy' )DED_DATE, "
            _Str += "       DEPTCONSUMPTIONdetl.it_code, "
            _Str += "       INITCAP (meddesc.itc_desc) itc_desc, "
            _Str += "       INITCAP (meddesc.itc_alias) item_alias, "
            _Str += "       dcn_qty qtyconsum , "
            ' Looseoh is fixed at 0. Together with ItemSlno, DbSerialNo and CSSD below, it exists
            ' only to give the returned table those columns.
            _Str += "       dcn_qoh   qoh,0 Looseoh,dcn_loose looseconsum, "
            _Str += "     MEDCATEGORY.MCC_BATCHRQD, "
            _Str += "       consumremark  remarks , DEPTCONSUMPTIONDETL.itc_doctype ,DEPTCONSUMPTIONDETL.itc_docno , DEPTCONSUMPTIONDETL.itc_slno  , ''   ItemSlno "
            ' The cancel flag defaults to 'N' and the MRP defaults to 0 when the stored value is
            ' null.
            _Str += " , ''  DbSerialNo,'' CSSD ,nvl(DEPTCONSUMPTIONDETL.Dcc_Cancel,'N') reqcancel,Meddesc.Itc_Breakable,Meddesc.Itn_Breakqty,nvl(DEPTCONSUMPTIONDETL.ITN_MRP,0) ITN_MRP "
            _Str += "  FROM DEPTCONSUMPTIONDETL, meddesc, medcategory "
            _Str += " WHERE  "
            _Str += "       DEC_SLNO = '" & Replace(_Decslno, "'", "''") & "' "
            _Str += "       AND meddesc.it_code = DEPTCONSUMPTIONdetl.it_code "
            _Str += "       AND medcategory.mc_code = meddesc.mc_code "
            Cmd.CommandText = _Str


            Using _DataReader As OleDbDataReader = Cmd.ExecuteReader()
                _DSReport.Load(_DataReader)
            End Using
            Con.Close()
            Return _DSReport
        Catch _Exception As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " + _Exception.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, _Exception, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Fetches the patient number and the salutation-prefixed name for one consumption header. The
    ''' (+) outer joins keep the header row even when it has no patient, or when the patient has no
    ''' salutation. In those cases pt_no is null and the name is built from the dot plus whatever
    ''' parts exist.
    ''' </summary>
    Public Function GetPatientDetails(ByVal _Decslno As String) As DataTable
        Dim _AppSettings As AppSettings = New AppSettings
        Dim Con As OleDbConnection = New OleDbConnection
        Dim Cmd As OleDbCommand = New OleDbCommand
        Dim _DSReport As DataTable = New DataTable
        Dim _Str As String = ""
        Dim sCurdatename As String = ""
        Try
            Con.ConnectionString = _AppSettings.GetConnectionString
            Con.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            Cmd.Connection = Con

            _Str = " SELECT patient.pt_no, INITCAP (salutation.sac_alias|| '.' ||patient.ptc_ptname) ptc_ptname "
            _Str &= "  FROM Deptconsumptionmast, patient ,salutation "
            _Str &= " WHERE patient.pt_no(+) = Deptconsumptionmast.pt_no "
            _Str &= "       AND dec_slno = '" & Replace(_Decslno, "'", "''") & "' "
            _Str &= " and salutation.sa_code(+) = patient.sa_code "

            Cmd.CommandText = _Str
            Using _DataReader As OleDbDataReader = Cmd.ExecuteReader()
                _DSReport.Load(_DataReader)
            End Using

            Con.Close()
            Return _DSReport
        Catch _Exception As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " + _Exception.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, _Exception, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs the same upsert as InsertReorderSettings on the same rows, but writes 0 to all five
    ''' reorder levels and reads only ReorderItCode from each item. All items are committed together
    ''' or all are rolled back.
    ''' </summary>
    Public Function InsertReorderSettingsForUpdate(ByVal _Reorder As ReorderSettingsDto, Optional ByVal sModule As String = "") As Boolean

        Dim _Oledbtran As OleDbTransaction
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim Con As OleDbConnection = New OleDbConnection
        Dim _AppSettings As AppSettings = New AppSettings
        Dim _exists As Integer = 0
        Dim strqry As String
        Try

            Con.ConnectionString = _AppSettings.GetConnectionString
            Con.Open()
            cmd.Connection = Con
            _Oledbtran = Con.BeginTransaction
            cmd.Transaction = _Oledbtran

            Dim sOupCode As String

            ' The module code picks the session key that holds the outlet: IT uses
            ' IndentOutletCode, PB uses PHCode, and NS and TH share OutletCode.
            If sModule = "IT" Then
                sOupCode = HttpContext.Current.Session("IndentOutletCode")
            ElseIf sModule = "PB" Then
                sOupCode = HttpContext.Current.Session("PHCode")

            ElseIf sModule = "NS" Then
                sOupCode = HttpContext.Current.Session("OutletCode")
            ElseIf sModule = "TH" Then
                sOupCode = HttpContext.Current.Session("OutletCode")
            End If
            ' The quotes are doubled once here, so every query in the loop reuses the escaped
            ' code.
            sOupCode = Replace(sOupCode, "'", "''")


            For Each _iReorder As ReorderSettingsItemDto In _Reorder.ReordeItem

                With _iReorder

                    Dim sItCode As String = Replace(.ReorderItCode, "'", "''")
                    ' The existence check is per outlet and item, plus the hospital code on a
                    ' central hospital, so the same item can hold a separate row for each
                    ' hospital.
                    strqry = "select count(*) from PHAMEDDETL where ou_code='" & sOupCode & "' and it_code='" & sItCode & "'"
                    If GetHospitalSettings.CentralHospital = True Then
                        strqry += " AND  PHC_MHCODE= '" & Replace(HttpContext.Current.Session("HoCode").ToString.Trim, "'", "''") & "'"
                    End If
                    cmd.CommandText = strqry

                    ' The count from ExecuteScalar is converted to Integer; any positive count
                    ' leads to an update and zero leads to an insert.
                    _exists = cmd.ExecuteScalar()
                    If _exists > 0 Then

                        strqry = "update PHAMEDDETL set ITN_MINQTY='" & 0 & "',ITN_MAXQTY='" & 0 & "',ITN_REMINLVL='" & 0 & "',ITN_REMEDLVL='" & 0 & "',ITN_REMAXLVL='" & 0 & "' "
                        strqry += " where OU_CODE='" & sOupCode & "' and IT_CODE='" & sItCode & "'"
                        If GetHospitalSettings.CentralHospital = True Then
                            strqry += " AND  PHC_MHCODE= '" & Replace(HttpContext.Current.Session("HoCode").ToString.Trim, "'", "''") & "'"
                        End If
                    Else

                        strqry = "insert into PHAMEDDETL (OU_CODE,IT_CODE,ITN_MINQTY,ITN_MAXQTY,ITN_REMINLVL,ITN_REMEDLVL,ITN_REMAXLVL"
                        If GetHospitalSettings.CentralHospital = True Then
                            strqry += " ,PHC_MHCODE "
                        End If
                        strqry += " ) "
                        strqry += "VALUES('" & sOupCode & "','" & sItCode & "','" & 0 & "','" & 0 & "','" & 0 & "','" & 0 & "','" & 0 & "' "
                        If GetHospitalSettings.CentralHospital = True Then
                            strqry += ",'" & Replace(HttpContext.Current.Session("HoCode").ToString.Trim, "'", "''") & "' "
                        End If
                        strqry += " ) "
                    End If

                    cmd.CommandText = strqry
                    cmd.ExecuteNonQuery()

                End With
            Next
            ' The commit comes after every item has been written; an exception on any item undoes
            ' the rows this call has already written.
            _Oledbtran.Commit()
            Return True

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback runs only when BeginTransaction was reached.
            If _Oledbtran IsNot Nothing Then _Oledbtran.Rollback()
            Return False
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves the min, max and three reminder levels of each item for the module's outlet, updating
    ''' its PHAMEDDETL row or inserting one when none exists. The whole list is one transaction, so
    ''' it is applied fully or not at all. An empty ReordeItem list writes nothing and still returns
    ''' True.
    ''' </summary>
    Public Function InsertReorderSettings(ByVal _Reorder As ReorderSettingsDto, Optional ByVal sModule As String = "") As Boolean

        Dim _Oledbtran As OleDbTransaction
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim Con As OleDbConnection = New OleDbConnection
        Dim _AppSettings As AppSettings = New AppSettings
        Dim _exists As Integer = 0
        Dim strqry As String
        Try

            Con.ConnectionString = _AppSettings.GetConnectionString
            Con.Open()
            cmd.Connection = Con
            _Oledbtran = Con.BeginTransaction
            cmd.Transaction = _Oledbtran

            Dim sOupCode As String

            If sModule = "IT" Then
                sOupCode = HttpContext.Current.Session("IndentOutletCode")
            ElseIf sModule = "PB" Then
                sOupCode = HttpContext.Current.Session("PHCode")

            ElseIf sModule = "NS" Then
                sOupCode = HttpContext.Current.Session("OutletCode")
            ElseIf sModule = "TH" Then
                sOupCode = HttpContext.Current.Session("OutletCode")
            End If
            sOupCode = Replace(sOupCode, "'", "''")

            For Each _iReorder As ReorderSettingsItemDto In _Reorder.ReordeItem

                With _iReorder

                    Dim sItCode As String = Replace(.ReorderItCode, "'", "''")
                    strqry = "select count(*) from PHAMEDDETL where ou_code='" & sOupCode & "' and it_code='" & sItCode & "'"
                    If GetHospitalSettings.CentralHospital = True Then
                        strqry += " AND  PHC_MHCODE= '" & Replace(HttpContext.Current.Session("HoCode").ToString.Trim, "'", "''") & "'"
                    End If
                    cmd.CommandText = strqry

                    _exists = cmd.ExecuteScalar()
                    If _exists > 0 Then


                        ' Each level string is quote-doubled and written as a quoted literal, so
                        ' the database converts it to the column's type.
                        strqry = "update PHAMEDDETL set ITN_MINQTY='" & Replace(.ReorderMin, "'", "''") & "',ITN_MAXQTY='" & Replace(.ReorderMax, "'", "''") & "',ITN_REMINLVL='" & Replace(.ReorderRMin, "'", "''") & "',ITN_REMEDLVL='" & Replace(.ReorderRMed, "'", "''") & "',ITN_REMAXLVL='" & Replace(.ReorderRMax, "'", "''") & "' "
                        strqry += " where OU_CODE='" & sOupCode & "' and IT_CODE='" & sItCode & "'"
                        If GetHospitalSettings.CentralHospital = True Then
                            strqry += " AND  PHC_MHCODE= '" & Replace(HttpContext.Current.Session("HoCode").ToString.Trim, "'", "''") & "'"
                        End If
                    Else

                        strqry = "insert into PHAMEDDETL (OU_CODE,IT_CODE,ITN_MINQTY,ITN_MAXQTY,ITN_REMINLVL,ITN_REMEDLVL,ITN_REMAXLVL"
                        If GetHospitalSettings.CentralHospital = True Then
                            strqry += " ,PHC_MHCODE "
                        End If
                        strqry += " ) "
                        strqry += "VALUES('" & sOupCode & "','" & sItCode & "','" & Replace(.ReorderMin, "'", "''") & "','" & Replace(.ReorderMax, "'", "''") & "','" & Replace(.ReorderRMin, "'", "''") & "','" & Replace(.ReorderRMed, "'", "''") & "','" & Replace(.ReorderRMax, "'", "''") & "' "
                        If GetHospitalSettings.CentralHospital = True Then
                            strqry += ",'" & Replace(HttpContext.Current.Session("HoCode").ToString.Trim, "'", "''") & "' "
                        End If
                        strqry += " ) "
                    End If

                    cmd.CommandText = strqry
                    cmd.ExecuteNonQuery()

                End With
            Next
            _Oledbtran.Commit()
            Return True

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _Oledbtran IsNot Nothing Then _Oledbtran.Rollback()
            Return False
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try

    End Function


End Class
