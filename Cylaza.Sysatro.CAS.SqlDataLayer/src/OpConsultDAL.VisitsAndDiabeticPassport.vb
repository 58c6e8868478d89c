' Reads and writes outpatient consultation, visit, patient-file, nurse-assessment and
' diabetic-passport data through OleDb against an Oracle database, shown by its use of nvl,
' to_date, sysdate and (+) outer joins. Each public method opens its own connection from
' AppSettings and binds values to positional "?" placeholders, always adding parameters in the
' order their placeholders appear in the final SQL. Every bound value passes through ToDbValue,
' which turns it into a string or DBNull. Queries that prefix a table with sClinicalUser first
' load that value from GetClinicalUser. Failures are logged through SaveTextToFile; readers then
' return an empty table or Nothing, and the two writers roll back and return False.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer.GlobalStuff
Imports System.Data.OleDb
Imports System.Web
Partial Public Class OpConsultDAL

    ''' <summary>
    ''' Returns file rows whose pfc_type is 'G' for one patient and doctor, ordered by PFID. A NULL
    ''' pfc_type counts as 'N' and is excluded. The (+) outer join keeps files that have no
    ''' category, with a NULL PHY_DESC. An empty VisitNo or IpNo, or a nPfId of 0, drops that
    ''' filter. On error this method returns Nothing rather than an empty table.
    ''' </summary>
    Public Function GetSavedPatientImages(ByVal Ptno As String, ByVal VisitNo As String, ByVal IpNo As String, ByVal DoCode As String, Optional ByVal nPfId As Long = 0) As DataTable
        Const MethodName As String = "GetSavedPatientImages"
        Dim objDtPfDetails As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdOleDB As New OleDbCommand
        Dim ConOleDB As New OleDbConnection
        Dim sSql As String = ""
        Try
            ConOleDB.ConnectionString = objAppSettings.GetConnectionString()
            ConOleDB.Open()
            cmdOleDB.Connection = ConOleDB
            sClinicalUser = objAppSettings.GetClinicalUser()

            sSql = "Select PFID, FILENAME, OTNOTE_CODE, OIN_SLNO,patientfiles.PHY_SLNO ,phycategorymast.PHY_DESC,DESCRIPTION " & _
                "from patientfiles," & sClinicalUser & "phycategorymast "
            ' The fixed placeholders take Ptno and then DoCode. Each optional clause below appends
            ' its SQL and its parameter in the same branch, so positions stay aligned. For
            ' example, VisitNo "12" with an empty IpNo binds PT_NO, DO_CODE and VSC_SLNO in that
            ' order.
            sSql = sSql & " where patientfiles.phy_slno=phycategorymast.phy_slno(+) and nvl(patientfiles.pfc_type,'N') ='G' and  PT_NO=? and Do_Code=? "
            cmdOleDB.Parameters.AddWithValue("?", ToDbValue(Ptno))
            cmdOleDB.Parameters.AddWithValue("?", ToDbValue(DoCode))
            ' In VB, a Nothing string compares equal to "", so a Nothing VisitNo also skips this
            ' filter. The same holds for IpNo below.
            If VisitNo <> "" Then
                sSql = sSql & " and VSC_SLNO=?"
                cmdOleDB.Parameters.AddWithValue("?", ToDbValue(VisitNo))
            End If
            If IpNo <> "" Then
                sSql = sSql & " and IP_NO=?"
                cmdOleDB.Parameters.AddWithValue("?", ToDbValue(IpNo))
            End If
            ' nPfId is a Long, so it is written into the SQL as a bare number rather than bound.
            ' With the default of 0, all matching files are returned.
            If nPfId > 0 Then
                sSql = sSql & " and PFID=" & nPfId & ""
            End If
            sSql = sSql & " order by PFID "
            cmdOleDB.CommandText = sSql
            Using ObjReader = cmdOleDB.ExecuteReader
                objDtPfDetails.Load(ObjReader)
            End Using
            Return objDtPfDetails
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request. These methods therefore expect to
            ' run inside an ASP.NET request; the same holds in every Catch block below.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl.ToString() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdOleDB.Dispose()
            ConOleDB.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' The function has no As clause, so its declared type is Object, although it returns a
    ''' DataTable. It returns every consultation of the patient that has a diagnosis, newest OPN_KEY
    ''' first, so the latest diagnosis is the first row. On error it returns the table as loaded so
    ''' far, which may be empty.
    ''' </summary>
    Public Function GetLastOtherDiagnosis(ByVal PtNo As String, Optional ByVal sDocode As String = "")
        Dim ObjAppSettings As New AppSettings
        Dim ConOleDb As New OleDbConnection
        Dim CmdOleDb As New OleDbCommand
        Dim Query As String = ""
        Dim dt As New DataTable
        Dim dtLastDiagnosis As New DataTable

        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ConOleDb.ConnectionString = ObjAppSettings.GetConnectionString()
            ConOleDb.Open()
            CmdOleDb.Connection = ConOleDb
            ' The diagnosis date comes back as dd/MM/yyyy text rather than a date value.
            Query = " SELECT A.OPC_DIAGN,TO_CHAR(A.VSD_DATE,'dd/MM/yyyy') DIAGDATE,B.DOC_NAME,A.OPN_KEY FROM " & sClinicalUser & "OPPATIENTCONSULT A,DOCTOR B "
            Query = Query & " WHERE PT_NO= ? "
            CmdOleDb.Parameters.AddWithValue("?", ToDbValue(PtNo))
            ' This is an inner join, so consultations whose DO_CODE has no DOCTOR row are left
            ' out.
            Query = Query & " AND A.DO_CODE = B.DO_CODE "
            Query = Query & " AND OPC_DIAGN IS NOT NULL    "
            Query = Query & " ORDER BY OPN_KEY DESC"

            CmdOleDb.CommandText = Query
            Using Reader = CmdOleDb.ExecuteReader
                dtLastDiagnosis.Load(Reader)
            End Using
            ConOleDb.Close()
            Return dtLastDiagnosis
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl.ToString() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return dtLastDiagnosis
        Finally
            CmdOleDb.Dispose()
            ConOleDb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the visit serial numbers for the patient and doctor on the calendar day of
    ''' dVisitDate. The time of day is dropped: 14:30 on a given day is sent as that day's date at
    ''' midnight. A stored vsd_date that carries a time would therefore not compare equal.
    ''' </summary>
    Public Function GetVisitByDate(ByVal Ptno As String, ByVal DoCode As String, ByVal dVisitDate As DateTime) As DataTable
        Const MethodName As String = "GetVisitByDate"
        Dim objDtImgDetails As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdOleDB As New OleDbCommand
        Dim ConOleDB As New OleDbConnection
        Dim sSql As String = ""
        Try
            ConOleDB.ConnectionString = objAppSettings.GetConnectionString()
            ConOleDB.Open()
            cmdOleDB.Connection = ConOleDB

            sSql = "select vsc_slno from visitdetl where pt_no=?" & " and do_code=? and "
            cmdOleDB.Parameters.AddWithValue("?", ToDbValue(Ptno))
            cmdOleDB.Parameters.AddWithValue("?", ToDbValue(DoCode))
            ' The date is formatted with InvariantCulture and parsed back with the same dd/MM/yyyy
            ' mask, so the server culture cannot swap day and month.
            sSql = sSql & " vsd_date = to_date('" & dVisitDate.tostring("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            cmdOleDB.CommandText = sSql
            Using ObjReader = cmdOleDB.ExecuteReader
                objDtImgDetails.Load(ObjReader)
            End Using
            Return objDtImgDetails
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl.ToString() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return objDtImgDetails
        Finally
            cmdOleDB.Dispose()
            ConOleDB.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists visits with doctor name, speciality and hospital description, newest first. When
    ''' sDrSettings is "Y", it includes every doctor linked to DoctorCode in
    ''' DIABETICPASSPORTDOCTORS. Otherwise it filters on DoctorCode itself, or covers all doctors
    ''' when the code is blank. Returns Nothing on error.
    ''' </summary>
    Public Function GetAllOpVisitsDetails(ByVal PatientNo As String, ByVal DoctorCode As String, Optional ByVal nDays As Long = 365, Optional ByVal sDrSettings As String = "") As DataTable
        Const MethodName As String = "GetAllOpVisitsDetails"
        Dim sSql As String = ""
        Dim objAppSettings As New AppSettings
        Dim ConOleDB As New OleDbConnection
        Dim cmdOleDB As New OleDbCommand
        Dim dtVisits As New DataTable
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            ConOleDB.ConnectionString = objAppSettings.GetConnectionString()
            ConOleDB.Open()
            cmdOleDB.Connection = ConOleDB
            ' Each WHERE fragment ends in "and", so the optional clauses can chain. The PT_NO
            ' clause appended last closes the condition.
            sSql = "  Select A.VSC_SLNO VisitSlNo, A.PT_NO PatientNo, A.DO_CODE DoCode, A.VSD_DATE VisitDate,A.US_CODE UserCode,initcap(B.DOC_NAME) Doctor,"
            sSql += " initcap(C.SPC_DESC) Speciality,MHC_DESC,A.MH_CODE from  "
            sSql += " VISITDETL A,Doctor B,Speciality C,MULTIHOSPITAL D where   "
            sSql += " A.do_code=B.DO_CODE and B.SP_CODE=C.SP_CODE  and "
            sSql += " A.mh_code=D.mh_code and "
            If sDrSettings = "Y" Then
                sSql = sSql + " A.do_code in (select Do_Code from DIABETICPASSPORTDOCTORS where DPC_DOCODE=?) and "
                cmdOleDB.Parameters.AddWithValue("?", ToDbValue(DoctorCode))
            Else
                ' DoctorCode must not be Nothing here, because Trim would throw; the error would
                ' be logged and Nothing returned.
                If DoctorCode.Trim() <> "" Then
                    sSql = sSql & " A.do_code =? and "
                    cmdOleDB.Parameters.AddWithValue("?", ToDbValue(DoctorCode))
                End If
            End If
            ' Only a positive nDays limits the range. With nDays 30, the bound is midnight 30 days
            ' before today, since DateTime.Today carries no time. Zero or a negative value returns
            ' the full history.
            If nDays > 0 Then
                'Only for simple view
                sSql = sSql & " A.vsd_date >= to_date('" & DateTime.Today.AddDays(-nDays).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') AND "
            End If
            ' The doctor parameter, when present, was added before this one, matching the
            ' placeholder order. IN with a single placeholder binds PatientNo as one value, so it
            ' matches exactly one patient number.
            sSql = sSql & " A.PT_NO in (?) order by A.VSD_DATE desc"
            cmdOleDB.Parameters.AddWithValue("?", ToDbValue(PatientNo))
            cmdOleDB.CommandText = sSql
            Using ObjReader = cmdOleDB.ExecuteReader
                dtVisits.Load(ObjReader)
            End Using
            ConOleDB.Close()
            Return dtVisits
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl.ToString() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            cmdOleDB.Dispose()
            ConOleDB.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves one set of passport rows under a single DDN_SLNO inside a transaction. A _DdnSlno of 0
    ''' creates a new set numbered max+1, or 1 on an empty table. A nonzero value deletes that set's
    ''' rows and inserts the list again, so an empty list with a nonzero number leaves the set
    ''' empty. The number given to a new set is not returned to the caller.
    ''' </summary>
    Public Function SaveDiabeticPassportDetails(ByVal _templateDtolist As List(Of DisbeticPassportDetails), ByVal _DdnSlno As Integer) As Boolean
        Const MethodName As String = "SaveOpNotes"
        Dim CmdOleDB As New OleDbCommand
        Dim ConOleDB As New OleDbConnection
        Dim objOleDbTrans As OleDbTransaction
        Dim objAppSettings As New AppSettings
        Dim DDnSlNo As Integer = 0
        Dim Query As String
        Try
            ConOleDB.ConnectionString = objAppSettings.GetConnectionString
            ConOleDB.Open()
            CmdOleDB.Connection = ConOleDB
            objOleDbTrans = ConOleDB.BeginTransaction
            CmdOleDB.Transaction = objOleDbTrans
            If _DdnSlno = 0 Then
                ' The exclusive lock lasts until Commit or Rollback. Two concurrent new saves
                ' therefore cannot both read the same max and reuse a number.
                CmdOleDB.CommandText = "LOCK TABLE DIABETICPASSPORTDET IN EXCLUSIVE MODE"
                CmdOleDB.ExecuteNonQuery()
                Query = "select nvl(max(DDN_SLNO),0)+1 MaxSlNo from DIABETICPASSPORTDET"
                CmdOleDB.CommandText = Query
                ' ExecuteScalar returns an Object, which is converted implicitly to Integer here.
                DDnSlNo = CmdOleDB.ExecuteScalar
            Else
                DDnSlNo = _DdnSlno
                Query = "Delete from DIABETICPASSPORTDET where DDN_SLNO=" & DDnSlNo & ""
                CmdOleDB.CommandText = Query
                CmdOleDB.ExecuteNonQuery()
            End If

            For Each _templateDto As DisbeticPassportDetails In _templateDtolist
                ' The command object is reused for every row. Without Clear, parameters from
                ' earlier rows would pile up and shift the placeholders.
                CmdOleDB.Parameters.Clear()
                ' DDN_SLNO and DPN_SLNO are written as literals. The placeholders, in order, are
                ' PT_NO, VSC_SLNO, DO_CODE, DDC_TEXTVALUE and US_CODE, and they match the five
                ' AddWithValue calls in this iteration.
                Query = "  insert into DIABETICPASSPORTDET (DDN_SLNO, DPN_SLNO, PT_NO, VSC_SLNO, DO_CODE, " & _
                                                             "DDD_DATEVALUE, DDC_TEXTVALUE, DDD_ENTDATE, US_CODE) values(" & _
                                                             DDnSlNo & "," & _templateDto.DPN_SLNO & ",?,?," & _
                                                             "?,"
                CmdOleDB.Parameters.AddWithValue("?", ToDbValue(_templateDto.PT_NO))
                CmdOleDB.Parameters.AddWithValue("?", ToDbValue(_templateDto.VSC_SLNO))
                CmdOleDB.Parameters.AddWithValue("?", ToDbValue(_templateDto.DO_CODE))
                ' An unset date, equal to Nothing, is stored as NULL. Any other value is stored as
                ' its day only, through invariant dd/MM/yyyy text and to_date.
                If _templateDto.DDD_DATEVALUE <> Nothing Then
                    Query = Query & "to_date('" & _templateDto.DDD_DATEVALUE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')" & ","
                Else
                    Query = Query & "NULL" & ","
                End If
                Query = Query & "?,sysdate,?)"
                CmdOleDB.Parameters.AddWithValue("?", ToDbValue(_templateDto.DDC_TEXTVALUE))
                ' US_CODE is taken from the session value "HoCode", so a session must exist when
                ' this runs.
                CmdOleDB.Parameters.AddWithValue("?", ToDbValue(HttpContext.Current.Session("HoCode")))
                CmdOleDB.CommandText = Query
                CmdOleDB.ExecuteNonQuery()
            Next
            objOleDbTrans.Commit()
            ConOleDB.Close()
            Return True
        Catch ex As Exception
            ' The transaction variable is still unassigned if opening the connection failed, so it
            ' is checked before rolling back.
            If objOleDbTrans IsNot Nothing Then objOleDbTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl.ToString() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            CmdOleDB.Dispose()
            ConOleDB.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns saved passport values joined with their master item, group and optional
    ''' PRODESCRIPTION text, which is outer-joined on PD_CODE. The join to DIABETICPASSPORTDET is
    ''' inner, so only items with saved values for the patient appear. An empty _VscSlno covers all
    ''' visits. Only items whose DPC_STATUS is 'Y' are kept, and a NULL status counts as 'N'.
    ''' </summary>
    Public Function GetDiabeticPassportDetails(ByVal _VscSlno As String, ByVal _Ptno As String) As DataTable
        Const methodName As String = "GetNursePacPatientinfoAdvise"
        Dim Query As String = ""
        Dim objAppSettings As New AppSettings
        Dim ConOleDb As New OleDbConnection
        Dim cmdOleDB As New OleDbCommand
        Dim dtTemplate As New DataTable
        Try
            ConOleDb.ConnectionString = objAppSettings.GetConnectionString
            ConOleDb.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            cmdOleDB.Connection = ConOleDb
            Query = " select DIABETICPASSPORTMST.DPN_SLNO,DGC_DESC , DPC_DESC, DIABETICPASSPORTMST.DGN_SLNO, DPC_STATUS, DPN_ORDER, DIABETICPASSPORTMST.PD_CODE, DPC_VITALFIELD,"
            ' The constant columns saved and Removed are returned as 0 for the caller to use. A
            ' NULL field type or result type is reported as 'N'.
            Query = Query & " 0 saved,0 Removed,PDC_DESC,nvl(DPC_FIELDTYPE,'N') DPC_FIELDTYPE ,nvl(DPC_ResultType,'N') DPC_ResultType,DDD_DATEVALUE,DDC_TEXTVALUE,DDN_SLNO ,"
            Query = Query & " DIABETICPASSPORTDET.VSC_SLNO,DIABETICPASSPORTDET.Pt_no,DIABETICPASSPORTDET.Do_code "
            Query = Query & " from DIABETICPASSPORTMST,DIABETICPASSPORTGRP,PRODESCRIPTION,DIABETICPASSPORTDET where"
            Query = Query & " DIABETICPASSPORTMST.DGN_SLNO=DIABETICPASSPORTGRP.dgn_slno "
            Query = Query & " and DIABETICPASSPORTMST.PD_CODE=PRODESCRIPTION.PD_CODE(+) "
            Query = Query & " and DIABETICPASSPORTMST.DPN_SLNO=DIABETICPASSPORTDET.DPN_SLNO "
            Query = Query & " and PT_NO=? "
            cmdOleDB.Parameters.AddWithValue("?", ToDbValue(_Ptno))
            If _VscSlno <> "" Then
                Query = Query & " and VSC_SLNO=? "
                cmdOleDB.Parameters.AddWithValue("?", ToDbValue(_VscSlno))
            End If
            Query = Query & " and nvl(DPC_STATUS,'N')='Y'"
            ' Rows come out grouped by group order, then by item order within each group.
            Query = Query & " order by DGN_ORDER,DPN_ORDER "
            cmdOleDB.CommandText = Query
            Using reader = cmdOleDB.ExecuteReader
                dtTemplate.Load(reader)
            End Using
            ConOleDb.Close()
            Return dtTemplate
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl.ToString() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return dtTemplate
        Finally
            cmdOleDB.Dispose()
            ConOleDb.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works in two steps. First it finds the highest NA_CODE nurse assessment for the visit,
    ''' patient, doctor and session hospital code. Only if one exists does it read that row's weight
    ''' and height, with NULLs turned into 0. When none exists, the returned table has no rows and
    ''' no columns, so callers should check Rows.Count before reading columns.
    ''' </summary>
    Public Function GetHeightAndWeightDetails(ByVal _VscSlno As String, ByVal _Ptno As String, ByVal DoctorCode As String) As Datatable
        Const methodName As String = "GetHeightAndWeightDetails"
        Dim Query As String = ""
        Dim objAppSettings As New AppSettings
        Dim ConOleDb As New OleDbConnection
        Dim cmdOleDB As New OleDbCommand
        Dim dtTemplate As New DataTable
        Dim NACode As String = ""
        Try
            ConOleDb.ConnectionString = objAppSettings.GetConnectionString
            ConOleDb.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            cmdOleDB.Connection = ConOleDb
            Query = " SELECT NVL(Max(NA_CODE),0) From " & sClinicalUser & "NURSE_ASSESSMENT Where  "
            Query = Query & "  VSC_SLNO=?  AND  "
            Query = Query & "    PT_NO=?   AND  "
            Query = Query & "    DO_CODE=? "
            Query = Query & "    AND NAC_MHCODE=? "
            cmdOleDB.Parameters.AddWithValue("?", ToDbValue(_VscSlno))
            cmdOleDB.Parameters.AddWithValue("?", ToDbValue(_Ptno))
            cmdOleDB.Parameters.AddWithValue("?", ToDbValue(DoctorCode))
            cmdOleDB.Parameters.AddWithValue("?", ToDbValue(HttpContext.Current.Session("HoCode")))
            cmdOleDB.CommandText = Query
            ' NVL makes the scalar 0 when nothing matches. Val then reads that as 0, so the second
            ' query is skipped.
            NACode = cmdOleDB.ExecuteScalar

            If Val(NACode) > 0 Then

                ' Parameters from the first query are cleared so the five placeholders below bind
                ' only NACode, visit, patient, doctor and hospital code.
                cmdOleDB.Parameters.Clear()
                Query = " SELECT NVL(OPN_WEIGHT,0) OPN_WEIGHT ,NVL(OPN_HEIGHT,0) OPN_HEIGHT,VSC_SLNO,PT_NO,DO_CODE From " & sClinicalUser & " NURSE_ASSESSMENT Where  "
                Query = Query & "  NA_CODE=?  AND  "
                Query = Query & "  VSC_SLNO=?  AND  "
                Query = Query & "    PT_NO=?   AND  "
                Query = Query & "    DO_CODE=? "
                Query = Query & "    AND NAC_MHCODE=? "
                cmdOleDB.Parameters.AddWithValue("?", ToDbValue(NACode))
                cmdOleDB.Parameters.AddWithValue("?", ToDbValue(_VscSlno))
                cmdOleDB.Parameters.AddWithValue("?", ToDbValue(_Ptno))
                cmdOleDB.Parameters.AddWithValue("?", ToDbValue(DoctorCode))
                cmdOleDB.Parameters.AddWithValue("?", ToDbValue(HttpContext.Current.Session("HoCode")))
                cmdOleDB.CommandText = Query
                Using reader = cmdOleDB.ExecuteReader
                    dtTemplate.Load(reader)
                End Using
            End If
            ConOleDb.Close()
            Return dtTemplate
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl.ToString() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return dtTemplate
        Finally
            cmdOleDB.Dispose()
            ConOleDb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Makes sure a consultation record exists for the visit, patient and doctor, then stores
    ''' sHiddenConsult on it, all in one transaction. An existing record is found before the
    ''' connection opens. A missing one is created through Save on this connection and transaction,
    ''' so the new row and the update commit or roll back together. Returns False after a rollback.
    ''' </summary>
    Public Function saveHiddenConsult(ByVal ptno As String, ByVal visitno As String, ByVal docode As String, ByVal sHiddenConsult As String, ByVal dVisitDate As DateTime) As Boolean
        Const Methodname = "saveHiddenConsult"
        Dim objAppsettings As New AppSettings
        Dim CmnOleDb As New OleDbConnection
        Dim cmdOleDb As New OleDbCommand
        Dim Tran As OleDbTransaction
        Dim Query As String = ""
        Dim ObjDb As New ClassDbFunctions
        Dim objOpConsultdto2 As New OpConsultDto
        Dim objOpConsultdto1 As New OpConsultDto
        Dim objOpConsultDal As New OpConsultDAL
        Try
            sClinicalUser = objAppsettings.GetClinicalUser()
            objOpConsultdto2 = objOpConsultDal.GetOpConsultation(visitno, ptno, docode, "N")
            CmnOleDb.ConnectionString = objAppsettings.GetConnectionString
            CmnOleDb.Open()
            cmdOleDb.Connection = CmnOleDb
            Tran = CmnOleDb.BeginTransaction
            cmdOleDb.Transaction = Tran
            If objOpConsultdto2.OpnKey = 0 Then
                objOpConsultdto1.VisitSlNo = visitno
                objOpConsultdto1.DoctorCode = docode
                objOpConsultdto1.PatientNo = ptno
                objOpConsultdto1.VisitDate = dVisitDate
                objOpConsultdto1 = objOpConsultDal.Save(objOpConsultdto1, CmnOleDb, Tran, "")
            Else
                objOpConsultdto1 = objOpConsultdto2
            End If

            ' This check covers a Save that did not assign a key. Throwing sends control to the
            ' Catch block, which rolls back the transaction.
            If objOpConsultdto1.OpnKey = 0 Then
                Throw New Exception("Failed to Save OpConsultation.")
            End If
            ' OpnKey is written as a number literal. Only the hidden-consultation text is bound.
            Query = "Update " & sClinicalUser & "oppatientconsult" & " set OPC_HIDDENCONSULTATION=? where opn_key=" & objOpConsultdto1.OpnKey & ""
            cmdOleDb.Parameters.AddWithValue("?", ToDbValue(sHiddenConsult))
            cmdOleDb.CommandText = Query
            cmdOleDb.ExecuteNonQuery()
            Tran.Commit()
            Return True
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl.ToString() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            CmnOleDb.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns the doctorHideSettings rows for the doctor code, so a nonempty table means a setting
    ''' exists. An error also yields an empty table, and the two cases look the same to the caller.
    ''' </summary>
    Public Function CheckDoctorHideDataconfidential(ByVal Do_code As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim ConOleDb As New OleDbConnection
        Dim cmdOleDB As New OleDbCommand
        Dim sTempId As String = ""
        Dim dt As New DataTable
        Try
            ConOleDb.ConnectionString = objAppSettings.GetConnectionString()
            ConOleDb.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmdOleDB.Connection = ConOleDb
            sTempId = " select do_code from " & sClinicalUser & "doctorHideSettings where do_code=?"
            cmdOleDB.Parameters.AddWithValue("?", ToDbValue(Do_code))
            cmdOleDB.CommandText = sTempId
            Using Reader = cmdOleDB.ExecuteReader
                dt.Load(Reader)
            End Using
            ConOleDb.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl.ToString() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return dt
        Finally
            cmdOleDB.Dispose()
            ConOleDb.Dispose()
        End Try
    End Function

    ' Oracle treats an empty string as NULL, so empty and missing values are both bound as NULL.
    Private Shared Function ToDbValue(ByVal value As Object) As Object
        ' Nothing and DBNull both map to DBNull.Value.
        If value Is Nothing OrElse IsDBNull(value) Then
            Return DBNull.Value
        End If
        ' Any other value is bound as its ToString text: 42 becomes "42", and a date becomes its
        ' current-culture text. Only an exactly empty string becomes NULL, so " " is still bound
        ' as a space.
        Dim sValue As String = value.ToString()
        If sValue = "" Then
            Return DBNull.Value
        End If
        Return sValue
    End Function

End Class
