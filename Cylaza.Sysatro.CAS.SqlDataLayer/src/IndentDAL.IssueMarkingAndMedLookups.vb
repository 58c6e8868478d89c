' Marks store and department issue lines and headers, and looks up clinic names, item categories
' and items stocked at an outlet. Every method opens its own OleDb connection from AppSettings and
' binds any values by position to ? markers. The two save methods run all their updates in one
' transaction that is rolled back whole on error; the reads load a reader into a new DataTable.
' Errors are logged through AppSettings.SaveTextToFile and returned as False or Nothing, so
' callers test the result. The department-issue reads return the key columns that
' SaveDeptIssueMarkingData matches on.
Imports System.Data.OleDb                                   'For OleDB code
Imports System.Configuration                            'For Appsetting method
Imports System.Data.SqlClient                                'For SQLConection
Imports Cylaza.Sysatro.CAS.Core
Imports System.Collections.Generic
Imports System.Web
Imports System.Reflection


Partial Public Class IndentDAL


#Region "Dept Issue Marking"
    ''' <summary>
    ''' Sets SIC_MARK and the marking user on each given SISMEDDETL line, then marks the SISMEDMAST
    ''' header once no uncancelled line of that issue is left unmarked, all in one transaction.
    ''' CountOfItems only feeds the error text. Whether the issue is complete is read from the
    ''' database here, whereas SaveDeptIssueMarkingData takes it from the caller as a flag.
    ''' </summary>
    Public Function SaveSRMarkingData(ByVal ListSRMarkingDto As List(Of StoreIssueMarkingDto), Optional ByVal CountOfItems As String = "") As Boolean
        Dim _AppSetting As New AppSettings                              'For Appsettings
        Dim _OleDbConnection As New OleDbConnection             'For SQL Connection
        Dim _OleDbCommand As New OleDbCommand                       'For SQL Commands
        ' Stays Nothing until BeginTransaction succeeds, which is why the Catch checks it before
        ' rolling back: a failure while opening the connection leaves no transaction to undo.
        Dim _OleDbTrans As OleDbTransaction                                    'For Transaction
        Dim rowsAffected As Integer

        Dim CurrentItem = ""
        Dim _Query As String = ""

        ' Opening the connection happens inside the Try here, so a connection failure is logged
        ' and returns False.
        Try
            _OleDbConnection.ConnectionString = _AppSetting.GetConnectionString             'Open DBConnection
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection                                     'Get OleDbCommand Object

            _OleDbTrans = _OleDbConnection.BeginTransaction                                         'Begin Oledb Transaction
            _OleDbCommand.Transaction = _OleDbTrans

            CurrentItem = ""
            For Each item As StoreIssueMarkingDto In ListSRMarkingDto

                Dim SRMarkingDto As StoreIssueMarkingDto = item
                ' Overwritten on each pass, so after the loop it holds only the last line's
                ' serial; that is the single issue whose header the completeness check below can
                ' mark in one call.
                CurrentItem = item.SicSlno

                _Query = "UPDATE SISMEDDETL  "
                _Query = _Query & "SET SIC_MARK='Y',SIC_MARKUSCODE=? "
                _Query = _Query & "WHERE SIC_SLNO=? AND IT_CODE=? AND "
                _Query = _Query & "ITC_DOCTYPE=? AND ITC_DOCNO=? AND "
                ' Only uncancelled lines match, so a cancelled or unknown line updates nothing and
                ' trips the check below; a line already marked still matches and is simply marked
                ' again.
                _Query = _Query & "ITC_SLNO =? AND nvl(SIC_CANCEL,'N')='N' "

                _OleDbCommand.CommandText = _Query
                _OleDbCommand.Parameters.Clear()
                ' The If(x, "") form sends an empty string instead of Nothing when the session
                ' user or a key property is missing.
                _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(SRMarkingDto.SicSlno, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(SRMarkingDto.IT_Code, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(SRMarkingDto.ITC_Doc_Type, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(SRMarkingDto.ITC_Doc_No, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(SRMarkingDto.ITC_SlNo, ""))
                rowsAffected = _OleDbCommand.ExecuteNonQuery()
                ' One line that updates nothing aborts the whole batch: the exception goes to the
                ' Catch, which rolls back every line marked so far, and the message carries the
                ' serial, the SQL and CountOfItems.
                If rowsAffected = 0 Then
                    Throw New Exception("NO ROW UPDATED SISMEDDETL " & SRMarkingDto.SicSlno & _Query & " COUNT : " & CountOfItems)
                End If
                SRMarkingDto = Nothing
            Next
            ' The count runs inside the same transaction, so the lines just updated already count
            ' as marked. For an issue with five live lines, three marked earlier and two now, the
            ' count is 0 and the header is marked; if one line is still open the count is 1 and
            ' the header stays unmarked.
            _Query = "select count(sic_slno) from SISMEDDETL where SIC_SLNO = ? AND nvl(SIC_CANCEL,'N')='N' and nvl(SIC_MARK,'N')='N' "
            _OleDbCommand.CommandText = _Query
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(CurrentItem, ""))
            ' COUNT always returns one numeric row, so CInt never receives a null here.
            Dim rec As Integer = CInt(_OleDbCommand.ExecuteScalar())
            If rec = 0 Then
                _Query = "UPDATE SISMEDMAST  "
                _Query = _Query & "SET SIC_MARK = 'Y' "
                _Query = _Query & "WHERE SIC_SLNO = ?"

                _OleDbCommand.CommandText = _Query
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("?", If(CurrentItem, ""))
                _OleDbCommand.ExecuteNonQuery()
            End If
            _OleDbTrans.Commit()                                                                    'Commit Transaction
            _OleDbConnection.Close()                                                                'Close Connection 

            Return True
        Catch ex As Exception
            If _OleDbTrans IsNot Nothing Then _OleDbTrans.Rollback() 'Roll back Transaction
            _AppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") 'Write Exception into Textfile
            Return False
        Finally
            _OleDbCommand.Dispose()                                                                   'Dispose Sql Command Object
            _OleDbConnection.Dispose()                                                                'Dispose Sql Connection Object
        End Try
    End Function

    ''' <summary>
    ''' Lists the uncancelled, unmarked DEPTISSUEMAST headers whose IMC_OUCODE is the given outlet,
    ''' newest issue number first, with clinic and outlet names. _filter is extra SQL text and
    ''' _ckhKitName adds a kit name column; both query branches return the same columns, so callers
    ''' can bind either.
    ''' </summary>
    Public Function GetMasterDataForDeptIssueMarking(ByVal oucode As String, Optional ByVal _filter As String = "", Optional ByVal _ckhKitName As Boolean = False) As DataTable
        Dim _AppSetting As New AppSettings                              'Creating instance For Appsettings
        Dim _OleDbConnection As New OleDbConnection                 'Creating instance For SQL Connection
        Dim _OleDbCommand As New OleDbCommand                       'Creating instance For SQL Commands
        Dim _IndentDetailDt As New DataTable

        Dim _Query As String = ""
        Dim _FilterQuery As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSetting.GetConnectionString                     'Open DBConnection
            _OleDbConnection.Open()
            'ClinicalUser_Code Static Variable Changeby Apr Session
            sClinicalUser = _AppSetting.GetClinicalUser()
            _OleDbCommand.Connection = _OleDbConnection

            ' The two branches build the same query except for how KIT_NAME is filled.
            If Not _ckhKitName Then
                ' slno numbers rows by issue date, newest first, while the rows themselves come
                ' back ordered by issue number, so slno follows row order only when the two orders
                ' agree.
                _Query = " SELECT ROW_NUMBER () OVER (ORDER BY DEPTISSUEMAST.IMD_DATE DESC) slno, "
                _Query = _Query & "       DEPTISSUEMAST.IM_NO issueno, "
                _Query = _Query & "       DEPTISSUEMAST.imc_slno reqno, "
                _Query = _Query & "       TO_CHAR (DEPTISSUEMAST.IMD_DATE, 'dd/MM/yyyy') issuedate, "
                _Query = _Query & "       DEPTISSUEMAST.IMC_RECV receivedby, "

                ' For a central hospital the clinic is the MULTIHOSPITAL description of the
                ' issuing hospital; otherwise it is the name from HOSPITAL, read by a subquery
                ' with no filter.
                If GetHospitalSettings.CentralHospital Then
                    _Query = _Query & " (SELECT INITCAP(MULTIHOSPITAL.MHC_DESC) FROM MULTIHOSPITAL  WHERE MULTIHOSPITAL.MH_CODE=DEPTISSUEMAST.IMC_MHCODE ) Clinic, "
                Else
                    _Query = _Query & " (SELECT INITCAP(HOC_NAME) FROM HOSPITAL) Clinic, "
                End If

                ' KIT_NAME is an empty literal here, so this branch has the same columns as the
                ' kit branch.
                _Query = _Query & "       INITCAP (outlet.ouc_desc) outlet ,'' KIT_NAME "
                'Add KIT_NAME for OSM dll left impact,  For CSSD dll outlet is empty


                _Query = _Query & "  FROM DEPTISSUEMAST, outlet "
                _Query = _Query & " WHERE NVL(DEPTISSUEMAST.IMC_CANCEL,'N')='N' "
                _Query = _Query & "   AND NVL(DEPTISSUEMAST.IMC_MARK,'N')='N' "
                ' The outlet argument filters IMC_OUCODE, while the outlet name shown comes from
                ' the join on OU_CODE further down, so the shown outlet can differ from the one
                ' asked for.
                _Query = _Query & "   AND DEPTISSUEMAST.IMC_OUCODE = ?"
                _OleDbCommand.Parameters.AddWithValue("?", If(oucode, ""))

                If GetHospitalSettings.CentralHospital Then
                    ' The destination hospital is compared with the session hospital code, falling
                    ' back to the issuing hospital when no destination is stored; this second
                    ' marker is bound after the outlet, matching its place in the SQL.
                    _Query = _Query & "       AND NVL(DEPTISSUEMAST.IMC_DESTMHCODE,DEPTISSUEMAST.IMC_MHCODE) = ?"
                    _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
                End If
                _Query = _Query & "       AND DEPTISSUEMAST.OU_CODE = outlet.ou_code  "

                ' _filter is appended as literal SQL after the join and before ORDER BY, with no
                ' parameters bound for it, so it has to begin with AND and carry its values
                ' inline.
                If _filter <> "" Then
                    _Query = _Query & _filter
                End If

                _Query = _Query & "      order by issueno desc "
            Else
                _Query = " SELECT ROW_NUMBER () OVER (ORDER BY DEPTISSUEMAST.IMD_DATE DESC) slno, "
                _Query = _Query & "       DEPTISSUEMAST.IM_NO issueno, "
                _Query = _Query & "       DEPTISSUEMAST.imc_slno reqno, "
                _Query = _Query & "       TO_CHAR (DEPTISSUEMAST.IMD_DATE, 'dd/MM/yyyy') issuedate, "
                _Query = _Query & "       DEPTISSUEMAST.IMC_RECV receivedby, "

                If GetHospitalSettings.CentralHospital Then
                    _Query = _Query & " (SELECT INITCAP(MULTIHOSPITAL.MHC_DESC) FROM MULTIHOSPITAL  WHERE MULTIHOSPITAL.MH_CODE=DEPTISSUEMAST.IMC_MHCODE ) Clinic, "
                Else
                    _Query = _Query & " (SELECT INITCAP(HOC_NAME) FROM HOSPITAL) Clinic, "
                End If

                _Query = _Query & "       INITCAP (outlet.ouc_desc) outlet  "
                'Add KIT_NAME for OSM dll left impact,  For CSSD dll outlet is empty
                _Query = _Query & "  , (select max( MEDDESC.ITC_DESC )  "
                _Query = _Query & "  from DEPTISSUEDETL, meddesc "
                _Query = _Query & "  where DEPTISSUEDETL.IMC_SLNO = DEPTISSUEMAST.IMC_SLNO "
                _Query = _Query & "  And MEDDESC.ITC_CSSDITEM = 'Y' "
                _Query = _Query & "  AND MEDDESC.IT_CODE (+)= DEPTISSUEDETL.IT_CODE ) KIT_NAME"

                _Query = _Query & "  FROM DEPTISSUEMAST, outlet "
                _Query = _Query & " WHERE NVL(DEPTISSUEMAST.IMC_CANCEL,'N')='N' "
                _Query = _Query & "   AND NVL(DEPTISSUEMAST.IMC_MARK,'N')='N' "
                _Query = _Query & "   AND DEPTISSUEMAST.IMC_OUCODE = ?"
                _OleDbCommand.Parameters.AddWithValue("?", If(oucode, ""))

                If GetHospitalSettings.CentralHospital Then
                    _Query = _Query & "       AND NVL(DEPTISSUEMAST.IMC_DESTMHCODE,DEPTISSUEMAST.IMC_MHCODE) = ?"
                    _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
                End If
                _Query = _Query & "       AND DEPTISSUEMAST.OU_CODE = outlet.ou_code  "

                If _filter <> "" Then
                    _Query = _Query & _filter
                End If

                _Query = _Query & "      order by issueno desc "
            End If

            ' Markers were added in the order they appear (outlet, then hospital code for a
            ' central hospital), which is what positional OleDb binding needs.
            _OleDbCommand.CommandText = _Query
            Using rdr As OleDbDataReader = _OleDbCommand.ExecuteReader
                _IndentDetailDt.Load(rdr)
            End Using
            _OleDbConnection.Close()
            Return _IndentDetailDt

        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") 'Write Exception into Textfile
            Return Nothing
        Finally
            _OleDbCommand.Dispose()                                                                                     'Dispose Sql Command Object
            _OleDbConnection.Dispose()                                                                                  'Dispose Sql Connection Object
        End Try
    End Function

    ''' <summary>
    ''' Returns the detail lines of one department issue that are not yet marked, with item,
    ''' category, batch, price, expiry and quantity columns. It also returns the item code and stock
    ''' keys (document type, document number, stock serial) that SaveDeptIssueMarkingData needs to
    ''' find the same line again.
    ''' </summary>
    Public Function GetChildDataForDeptIssueMarkingBySlNo(ByVal IMC_SLNO As String) As DataTable
        Dim _AppSetting As New AppSettings                              'Creating instance For Appsettings
        Dim _OleDbConnection As New OleDbConnection                 'Creating instance For SQL Connection
        Dim _OleDbCommand As New OleDbCommand                       'Creating instance For SQL Commands
        Dim _IndentDetailDt As New DataTable

        Dim _Query As String = ""
        Dim _FilterQuery As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSetting.GetConnectionString                     'Open DBConnection
            _OleDbConnection.Open()
            'ClinicalUser_Code Static Variable Changeby Apr Session
            sClinicalUser = _AppSetting.GetClinicalUser()
            _OleDbCommand.Connection = _OleDbConnection

            _Query = "SELECT DEPTISSUEMAST.IM_NO, "
            ' ROWNUM numbers rows in the order Oracle produces them, since the query has no ORDER
            ' BY.
            _Query = _Query & "       ROWNUM SLNO, "
            _Query = _Query & "       DEPTISSUEDETL.IMC_SLNO, "
            _Query = _Query & "       DEPTISSUEDETL.IT_CODE, "
            _Query = _Query & "       MEDDESC.ITC_ALIAS, "
            ' The batch number is shown only for categories that need one; other lines get a
            ' single space.
            _Query = _Query & "       DECODE(MEDCATEGORY.MCC_BATCHRQD,'Y',DEPTISSUEDETL.ITC_BATCHNO,' ') ITC_BATCHNO, "
            _Query = _Query & "       round(DEPTISSUEDETL.ITN_MRP , 2)  ITN_MRP, "
            _Query = _Query & "       INITCAP (meddesc.itc_desc) itc_desc, "
            _Query = _Query & "       TO_CHAR (DEPTISSUEDETL.itd_expdate, 'dd/MM/yyyy') itd_expdate, "
            _Query = _Query & "       round( idn_qty , 2  ) sin_qty, "
            _Query = _Query & "       round( IDN_LOOSE , 2  ) loose_qty, "
            _Query = _Query & "       MEDCATEGORY.MCC_ALIAS  ,INITCAP(MEDCATEGORY.MCC_desc) MCC_desc, deptissuedetl.itc_docno , deptissuedetl.itc_doctype , deptissuedetl.itc_slno"
            _Query = _Query & "  FROM DEPTISSUEDETL, "
            _Query = _Query & "       MEDDESC, "
            _Query = _Query & "       DEPTISSUEMAST, "
            _Query = _Query & "       MEDCATEGORY "
            _Query = _Query & " WHERE     DEPTISSUEDETL.IMC_SLNO = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(IMC_SLNO, ""))
            _Query = _Query & "       AND MEDDESC.IT_CODE = DEPTISSUEDETL.IT_CODE "
            _Query = _Query & "       AND DEPTISSUEDETL.IMC_SLNO = DEPTISSUEMAST.IMC_SLNO "
            ' Lines drop out of this list once SaveDeptIssueMarkingData sets IDC_MARK, so a second
            ' read after saving shows only the lines still open.
            _Query = _Query & "       AND MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE  AND NVL(IDC_MARK,'N') = 'N' "
            _OleDbCommand.CommandText = _Query
            Using rdr As OleDbDataReader = _OleDbCommand.ExecuteReader
                _IndentDetailDt.Load(rdr)
            End Using
            _OleDbConnection.Close()
            Return _IndentDetailDt

        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") 'Write Exception into Textfile
            Return Nothing
        Finally
            _OleDbCommand.Dispose()                                                                                     'Dispose Sql Command Object
            _OleDbConnection.Dispose()                                                                                  'Dispose Sql Connection Object
        End Try
    End Function

    ''' <summary>
    ''' Marks each given DEPTISSUEDETL line with the damage value, the session user and the current
    ''' date, in one transaction. CountOfItems = "Y" means the caller treats the issue as complete,
    ''' and the DEPTISSUEMAST header of each line is then marked too; any other value leaves headers
    ''' alone.
    ''' </summary>
    Public Function SaveDeptIssueMarkingData(ByVal ListSRMarkingDto As List(Of DeptIssueMarkingDto), Optional ByVal CountOfItems As String = "") As Boolean
        Dim _AppSetting As New AppSettings                              'For Appsettings
        Dim _OleDbConnection As New OleDbConnection             'For SQL Connection
        Dim _OleDbCommand As New OleDbCommand                       'For SQL Commands
        Dim _OleDbTrans As OleDbTransaction                                    'For Transaction

        Dim _Query As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSetting.GetConnectionString             'Open DBConnection
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection                                     'Get OleDbCommand Object

            _OleDbTrans = _OleDbConnection.BeginTransaction                                         'Begin Oledb Transaction
            _OleDbCommand.Transaction = _OleDbTrans

            For Each item As DeptIssueMarkingDto In ListSRMarkingDto

                Dim SRMarkingDto As DeptIssueMarkingDto = item


                _Query = "UPDATE DEPTISSUEDETL  "
                _Query = _Query & "SET idc_mark='Y',DPC_DAMAGE=?,IDC_MARKUSCODE=?,IDD_MARKDATE=sysdate "
                _Query = _Query & "WHERE imc_slno=? AND IT_CODE=? AND "
                _Query = _Query & "ITC_DOCTYPE=? AND ITC_DOCNO=? AND "
                _Query = _Query & "ITC_SLNO =?"
                _OleDbCommand.CommandText = _Query
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("?", If(SRMarkingDto.Damage, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(SRMarkingDto.IMC_Slno, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(SRMarkingDto.IT_Code, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(SRMarkingDto.ITC_Doc_Type, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(SRMarkingDto.ITC_Doc_No, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(SRMarkingDto.ITC_SlNo, ""))
                ' The row count is not checked, so a line that matches nothing is passed over
                ' without aborting the batch, unlike in SaveSRMarkingData.
                _OleDbCommand.ExecuteNonQuery()
                ' The header update repeats for every line, each time with that line's IMC_Slno,
                ' so lines of several issues all get their headers marked when the flag is set.
                If CountOfItems = "Y" Then
                    _Query = "UPDATE DEPTISSUEMAST  "
                    _Query = _Query & "SET imc_mark = 'Y' "
                    _Query = _Query & "WHERE imc_slno = ?"

                    _OleDbCommand.CommandText = _Query
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("?", If(SRMarkingDto.IMC_Slno, ""))
                    _OleDbCommand.ExecuteNonQuery()
                End If
                SRMarkingDto = Nothing
            Next

            _OleDbTrans.Commit()                                                                    'Commit Transaction
            _OleDbConnection.Close()                                                                'Close Connection 

            Return True
        Catch ex As Exception
            If _OleDbTrans IsNot Nothing Then _OleDbTrans.Rollback() 'Roll back Transaction
            _AppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") 'Write Exception into Textfile
            Return False
        Finally
            _OleDbCommand.Dispose()                                                                   'Dispose Sql Command Object
            _OleDbConnection.Dispose()                                                                'Dispose Sql Connection Object
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-column table named Mhc_Desc in both branches, so callers read the clinic name
    ''' the same way whether or not the hospital setting is central.
    ''' </summary>
    Public Function GetClinic(ByVal MhCode As String) As DataTable
        Dim _AppSetting As New AppSettings                              'Creating instance For Appsettings
        Dim _OleDbConnection As New OleDbConnection                 'Creating instance For SQL Connection
        Dim _OleDbCommand As New OleDbCommand                       'Creating instance For SQL Commands
        Dim _MedCategoryDt As New DataTable
        Dim _Query As String = ""
        Dim _FilterQuery As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSetting.GetConnectionString                     'Open DBConnection
            _OleDbConnection.Open()
            'ClinicalUser_Code Static Variable Changeby Apr Session
            sClinicalUser = _AppSetting.GetClinicalUser()
            _OleDbCommand.Connection = _OleDbConnection

            If GetHospitalSettings.CentralHospital Then
                _Query = "Select Initcap(Mhc_Desc) Mhc_Desc From Multihospital Where Mh_Code = ?"
                _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            Else
                ' Outside a central hospital MhCode is ignored and no parameter is bound; the name
                ' comes from the HOSPITAL table.
                _Query = "Select Initcap(HOC_NAME) Mhc_Desc From hospital "

            End If

            _OleDbCommand.CommandText = _Query
            Using rdr As OleDbDataReader = _OleDbCommand.ExecuteReader
                _MedCategoryDt.Load(rdr)
            End Using
            _OleDbConnection.Close()
            Return _MedCategoryDt
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") 'Write Exception into Textfile
            Return Nothing
        Finally
            _OleDbCommand.Dispose()                                                                                     'Dispose Sql Command Object
            _OleDbConnection.Dispose()                                                                                  'Dispose Sql Connection Object
        End Try
    End Function

    ''' <summary>
    ''' Finds categories whose description contains the search word, sorted by description.
    ''' </summary>
    Public Function GetMedcategory(ByVal SWord As String) As DataTable
        Dim _AppSetting As New AppSettings                              'Creating instance For Appsettings
        Dim _OleDbConnection As New OleDbConnection                 'Creating instance For SQL Connection
        Dim _OleDbCommand As New OleDbCommand                       'Creating instance For SQL Commands
        Dim _MedCategoryDt As New DataTable
        Dim _Query As String = ""
        Dim _FilterQuery As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSetting.GetConnectionString                     'Open DBConnection
            _OleDbConnection.Open()
            'ClinicalUser_Code Static Variable Changeby Apr Session
            sClinicalUser = _AppSetting.GetClinicalUser()
            _OleDbCommand.Connection = _OleDbConnection
            _Query += "  SELECT medcategory.mc_code, INITCAP (medcategory.mcc_desc) mcc_desc "
            _Query += "    FROM medcategory "
            _Query = _Query & "   WHERE medcategory.mcc_desc LIKE ? "
            ' The word is upper-cased but mcc_desc is compared as stored, so a match needs that
            ' text in upper case in the column. An empty word gives the pattern %% and returns
            ' every category with a description; a word of Nothing makes ToUpper throw, which is
            ' logged and returned as Nothing.
            _OleDbCommand.Parameters.AddWithValue("?", "%" & SWord.ToUpper() & "%")
            _Query += "ORDER BY medcategory.mcc_desc ASC "

            _OleDbCommand.CommandText = _Query
            Using rdr As OleDbDataReader = _OleDbCommand.ExecuteReader
                _MedCategoryDt.Load(rdr)
            End Using
            _OleDbConnection.Close()
            Return _MedCategoryDt
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") 'Write Exception into Textfile
            Return Nothing
        Finally
            _OleDbCommand.Dispose()                                                                                     'Dispose Sql Command Object
            _OleDbConnection.Dispose()                                                                                  'Dispose Sql Connection Object
        End Try
    End Function

    ''' <summary>
    ''' Returns the category and description of one item along with its breakable flag, break
    ''' quantity and alias; an unknown item code gives an empty table, not Nothing.
    ''' </summary>
    Public Function GetCategoryForItem(ByVal ItemCode As String) As DataTable
        Dim _AppSetting As New AppSettings                              'Creating instance For Appsettings 
        Dim _OleDbConnection As New OleDbConnection                 'Creating instance For SQL Connection
        Dim _OleDbCommand As New OleDbCommand                       'Creating instance For SQL Commands
        Dim _MedCategoryDt As New DataTable
        Dim _Query As String = ""
        Dim _FilterQuery As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSetting.GetConnectionString                     'Open DBConnection
            _OleDbConnection.Open()
            'ClinicalUser_Code Static Variable Changeby Apr Session
            sClinicalUser = _AppSetting.GetClinicalUser()
            _OleDbCommand.Connection = _OleDbConnection

            ' Both description columns carry the alias MCC_DESC. NVL defaults the breakable flag
            ' to 'N', and DECODE turns a null or zero break quantity into 1, so ITN_BREAKQTY is
            ' never 0 or null: 10 stays 10, and 0 becomes 1.
            _Query = " SELECT INITCAP(MEDCATEGORY.MCC_DESC) MCC_DESC,INITCAP(MEDDESC.ITC_DESC) MCC_DESC,MEDCATEGORY.MC_CODE,NVL(ITC_BREAKABLE,'N') ITC_BREAKABLE,DECODE(NVL(ITN_BREAKQTY,0),0,1,ITN_BREAKQTY) ITN_BREAKQTY,MEDDESC.ITC_ALIAS "
            _Query = _Query & "  FROM MEDCATEGORY, MEDDESC "
            _Query = _Query & " WHERE MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE AND MEDDESC.IT_CODE = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(ItemCode, ""))

            _OleDbCommand.CommandText = _Query
            Using rdr As OleDbDataReader = _OleDbCommand.ExecuteReader
                _MedCategoryDt.Load(rdr)
            End Using
            _OleDbConnection.Close()
            Return _MedCategoryDt
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") 'Write Exception into Textfile
            Return Nothing
        Finally
            _OleDbCommand.Dispose()                                                                                     'Dispose Sql Command Object
            _OleDbConnection.Dispose()                                                                                  'Dispose Sql Connection Object
        End Try
    End Function

    ''' <summary>
    ''' Looks up active items (ITC_STATUS 'Y') that have stock rows at the given outlet, optionally
    ''' narrowed by a name fragment and a category code, and returns at most 50 of them in
    ''' description order, numbered in lblSlNo.
    ''' </summary>
    Public Function GetMedDesc(ByVal sCurWord As String, ByVal outletcode As String, Optional ByVal Mccode As String = "") As DataTable
        Dim _AppSetting As New AppSettings                              'Creating instance For Appsettings
        Dim _OleDbConnection As New OleDbConnection                 'Creating instance For SQL Connection
        Dim _OleDbCommand As New OleDbCommand                       'Creating instance For SQL Commands
        Dim _MedDescDt As New DataTable
        Dim _Query As String = ""
        Dim _FilterQuery As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSetting.GetConnectionString                     'Open DBConnection
            _OleDbConnection.Open()
            'ClinicalUser_Code Static Variable Changeby Apr Session
            sClinicalUser = _AppSetting.GetClinicalUser()
            _OleDbCommand.Connection = _OleDbConnection

            _Query += "  SELECT DISTINCT "
            _Query += "         (Meddesc.It_Code), "
            _Query += "         ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY Meddesc.Itc_Desc) lblSlNo, "
            _Query += "         Meddesc.Itc_Alias, "
            _Query += "         Meddesc.It_Code, "
            _Query += "         Meddesc.Itc_Desc, "
            _Query += "         Meddesc.Mc_Code "
            ' The inner query groups away the many stock rows an item can have, so each item
            ' appears once before the limit is applied.
            _Query += "    FROM (SELECT * FROM (SELECT Meddesc.Itc_Alias, Meddesc.It_Code, Meddesc.Itc_Desc, Meddesc.Mc_Code "
            _Query += "    FROM Meddesc, Phamedstock "
            _Query += "   WHERE     Phamedstock.It_Code = Meddesc.It_Code "
            _Query += "         AND Meddesc.Itc_Status = 'Y' "
            _Query = _Query & "         AND Phamedstock.Ou_Code = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(outletcode, ""))
            ' Each optional filter adds its marker and its value together, so the bound order
            ' stays outlet, then word, then category for any mix of filters; the word is trimmed
            ' and upper-cased and compared with itc_desc as stored.
            If Not (sCurWord Is Nothing) And sCurWord <> "" Then
                _Query = _Query & " and    meddesc.itc_desc like ? "
                _OleDbCommand.Parameters.AddWithValue("?", "%" & sCurWord.Trim().ToUpper & "%")
            End If
            If Not (Mccode Is Nothing) And Mccode <> "" Then
                _Query = _Query & "   and   meddesc.mc_code = ? "
                _OleDbCommand.Parameters.AddWithValue("?", Mccode)
            End If
            _Query += "GROUP BY Meddesc.Itc_Alias, "
            _Query += "         Meddesc.It_Code, "
            _Query += "         Meddesc.Itc_Desc, "
            _Query += "         Meddesc.Mc_Code "
            ' ROWNUM is applied to the already ordered subquery, so the 50 kept are the first 50
            ' by description: with 120 matching items, items 51 to 120 are dropped. The outer
            ' ORDER BY restores the order after the wrap.
            _Query += "ORDER BY Itc_Desc) WHERE ROWNUM <= 50) Meddesc "
            _Query += "ORDER BY Itc_Desc "

            _OleDbCommand.CommandText = _Query
            Using rdr As OleDbDataReader = _OleDbCommand.ExecuteReader
                _MedDescDt.Load(rdr)
            End Using
            _OleDbConnection.Close()
            Return _MedDescDt
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") 'Write Exception into Textfile
            Return Nothing
        Finally
            _OleDbCommand.Dispose()                                                                                     'Dispose Sql Command Object
            _OleDbConnection.Dispose()                                                                                  'Dispose Sql Connection Object
        End Try
    End Function
#End Region
End Class
