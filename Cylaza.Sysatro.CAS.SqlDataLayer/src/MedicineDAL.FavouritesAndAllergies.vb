' Data-access routines for medicine favourites, medicine defaults, allergy lookups and dosage
' descriptions, written in Oracle SQL syntax and sent through OleDb with positional "?"
' parameters. The two save methods process every DTO in a list inside one transaction. They commit
' only after the whole list succeeds; on any failure they roll back, log and rethrow. The four
' lookup methods build a SELECT, add parameters in exactly the order their placeholders appear,
' load the rows into a DataTable, and on failure log and return Nothing instead of throwing. Each
' method opens and disposes its own connection. Each also reloads the sClinicalUser field from
' AppSettings, which GettemplateGenericItems splices into its SQL as a table prefix.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class MedicineDAL





#Region "DoctorGroup Medicine Favourite"


    ''' <summary>
    ''' For each DTO, deletes any deptmedicine row for that doctor, medicine and consult type, then
    ''' inserts a fresh row only when Favourites is True. A False flag therefore removes the
    ''' favourite. If the list repeats a key, each later entry deletes what the earlier one
    ''' inserted, so the last occurrence decides the outcome. The medicine key is EMN_CODE when
    ''' bExternalMedicine is set and IT_CODE otherwise. The method returns True or throws; it never
    ''' returns False.
    ''' </summary>
    Public Function SaveDepartMedFavourite(ByVal _MedicineDtoList As List(Of MedicineDto), ByVal bExternalMedicine As Boolean, Optional ByVal ConsultType As String = "O") As Boolean
        Dim oApp As AppSettings = New AppSettings()
        Dim oConnection As OleDbConnection = New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim oTrans As OleDbTransaction
        Dim oDbFunctions As New ClassDbFunctions()

        Dim lCounter As Integer = 0
        Dim sQuery As String = ""
        Dim sSql As String = ""


        Try
            Me.sClinicalUser = oApp.GetClinicalUser()

            oConnection.ConnectionString = oApp.GetConnectionString()
            oConnection.Open()
            oCmd.Connection = oConnection
            ' The command must carry the connection's open transaction, or OleDb refuses to
            ' execute it; this is also what lets the rollback below undo every row.
            oTrans = oConnection.BeginTransaction
            oCmd.Transaction = oTrans
            Try

                For Each _MedicineDto As MedicineDto In _MedicineDtoList

                    ' OleDb binds parameters by position, not by name, so values left over from
                    ' the previous DTO would shift every placeholder if the collection were not
                    ' cleared.
                    oCmd.Parameters.Clear()
                    sQuery = "DELETE FROM  deptmedicine WHERE DP_CODE=? "
                    ' Appending "" turns a Nothing property into an empty string, so the parameter
                    ' always has a value to bind.
                    oCmd.Parameters.AddWithValue("?", _MedicineDto.DoctorCode & "")
                    If bExternalMedicine = True Then
                        sQuery &= "AND EMN_CODE=? "
                        oCmd.Parameters.AddWithValue("?", _MedicineDto.ExternalMedicineCode)
                    Else
                        sQuery &= "AND IT_CODE=? "
                        oCmd.Parameters.AddWithValue("?", _MedicineDto.MedicineCode & "")
                    End If

                    ' ConsultType defaults to "O". Favourites saved under one consult type are
                    ' neither deleted nor replaced by a save under another.
                    sQuery = sQuery & " AND DPC_CONSULTTYPE=?"
                    oCmd.Parameters.AddWithValue("?", ConsultType & "")
                    oCmd.CommandText = sQuery
                    oCmd.ExecuteNonQuery()

                    'Fav item
                    If _MedicineDto.Favourites = True Then

                        oCmd.Parameters.Clear()
                        ' The column list and the VALUES list must stay in step: medicine code,
                        ' DP_CODE ← DoctorCode, DS_CODE ← FrequencyCode, PERIOD_TYPE, PERIOD,
                        ' RM_CODE ← RemarksCode, DPC_CONSULTTYPE, Remarks, DOSAGEQTY ← Dosage,
                        ' UN_CODE ← UnCode, US_CODE, DPD_EDTDATE.
                        sQuery = " Insert Into deptmedicine( "
                        If bExternalMedicine = True Then
                            sQuery &= "EMN_CODE,"
                        Else
                            sQuery &= "IT_CODE,"
                        End If

                        sQuery &= "DP_CODE,DS_CODE,PERIOD_TYPE, "
                        sQuery &= "PERIOD,RM_CODE,DPC_CONSULTTYPE,Remarks,DOSAGEQTY,UN_CODE,US_CODE,DPD_EDTDATE "
                        sQuery &= ")Values("

                        If bExternalMedicine = True Then
                            sQuery &= "?, "
                            oCmd.Parameters.AddWithValue("?", _MedicineDto.ExternalMedicineCode)
                        Else
                            sQuery &= "?, "
                            oCmd.Parameters.AddWithValue("?", _MedicineDto.MedicineCode & "")
                        End If

                        sQuery = sQuery & "? ,"
                        oCmd.Parameters.AddWithValue("?", _MedicineDto.DoctorCode & "")

                        sQuery = sQuery & "?,"
                        oCmd.Parameters.AddWithValue("?", _MedicineDto.FrequencyCode & "")
                        sQuery = sQuery & "?,"
                        oCmd.Parameters.AddWithValue("?", _MedicineDto.PeriodType & "")

                        sQuery = sQuery & "?,"
                        oCmd.Parameters.AddWithValue("?", _MedicineDto.Period & "")
                        sQuery = sQuery & "?,"
                        oCmd.Parameters.AddWithValue("?", _MedicineDto.RemarksCode & "")

                        sQuery = sQuery & "?,"
                        oCmd.Parameters.AddWithValue("?", ConsultType & "")
                        sQuery = sQuery & "?,"
                        oCmd.Parameters.AddWithValue("?", _MedicineDto.Remarks & "")
                        sQuery = sQuery & "?,"
                        oCmd.Parameters.AddWithValue("?", _MedicineDto.Dosage & "")
                        sQuery = sQuery & "?,"
                        oCmd.Parameters.AddWithValue("?", _MedicineDto.UnCode & "")
                        ' US_CODE takes the session's UserCode, and DPD_EDTDATE takes the
                        ' database's sysdate rather than a bound value. That gives 11 parameters
                        ' for 12 columns.
                        sQuery = sQuery & "?,sysdate"
                        oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
                        sQuery = sQuery & ") "
                        oCmd.CommandText = sQuery
                        oCmd.ExecuteNonQuery()

                    End If

                Next

            Finally
            End Try

            ' Commit happens only after every DTO has run, so one failing row discards the whole
            ' list. An empty list commits nothing and still returns True.
            oTrans.Commit()
            oConnection.Close()

            Return True
        Catch ex As Exception
            ' oTrans stays Nothing when the failure happens before BeginTransaction, for example
            ' while opening the connection, so the check avoids a second exception here.
            If oTrans IsNot Nothing Then oTrans.Rollback()

            ' The log text includes HttpContext.Current.Request.RawUrl, so this error path depends
            ' on running inside a web request.
            oApp.SaveTextToFile("Method : " & _
                            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                            " Exception Path : " & _
                            HttpContext.Current.Request.RawUrl & " - " & _
                            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' The original exception travels as InnerException, so callers see the underlying
            ' database error beneath this message.
            Throw New Exception("Failed to Save SaveFavouriteMedicine.", ex)
        Finally
            ' Runs on success and failure alike; disposing after Close on the success path is
            ' harmless.
            oCmd.Dispose()
            oConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Overwrites the default route, dosage unit, strength and dosage on MEDDESC for each DTO's
    ''' IT_CODE, all in one transaction with the same commit, rollback and rethrow behaviour as the
    ''' favourites save.
    ''' </summary>
    Public Function SaveDefaultMedicine(ByVal _MedicineDtoList As List(Of MedicineDto)) As Boolean
        Dim oApp As AppSettings = New AppSettings()
        Dim oConnection As OleDbConnection = New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim oTrans As OleDbTransaction
        Dim oDbFunctions As New ClassDbFunctions()

        Dim lCounter As Integer = 0
        Dim sQuery As String = ""
        Dim sSql As String = ""


        Try
            Me.sClinicalUser = oApp.GetClinicalUser()

            oConnection.ConnectionString = oApp.GetConnectionString()
            oConnection.Open()
            oCmd.Connection = oConnection
            oTrans = oConnection.BeginTransaction
            oCmd.Transaction = oTrans
            Try

                For Each _MedicineDto As MedicineDto In _MedicineDtoList

                    oCmd.Parameters.Clear()
                    sQuery = " UPDATE MEDDESC "
                    sQuery = sQuery & "   SET MR_CODE = ?, "
                    oCmd.Parameters.AddWithValue("?", _MedicineDto.DefaultRouteCode & "")
                    sQuery = sQuery & "       UN_CODE_DOSAGE_DEFAULT = ?, "
                    oCmd.Parameters.AddWithValue("?", _MedicineDto.DefaultUOMCode & "")
                    sQuery = sQuery & "       ITC_STRENGTH = ?, "
                    oCmd.Parameters.AddWithValue("?", _MedicineDto.DefaultStrength & "")
                    ' A dosage of zero or less writes NULL without a placeholder. In that case
                    ' four parameters are bound instead of five, and the IT_CODE value moves to
                    ' position four to match. For example, defaultDosage = 0 yields "MR_CODE=?,
                    ' UN_CODE_DOSAGE_DEFAULT=?, ITC_STRENGTH=?, ITC_DOSAGE_DEFAULT=NULL WHERE
                    ' IT_CODE=?".
                    If _MedicineDto.defaultDosage > 0 Then
                        sQuery = sQuery & "       ITC_DOSAGE_DEFAULT = ? "
                        oCmd.Parameters.AddWithValue("?", _MedicineDto.defaultDosage)
                    Else
                        sQuery = sQuery & "       ITC_DOSAGE_DEFAULT = NULL "
                    End If
                    ' An IT_CODE that matches no row updates nothing and raises no error.
                    sQuery = sQuery & " WHERE IT_CODE = ? "
                    oCmd.Parameters.AddWithValue("?", _MedicineDto.MedicineCode & "")
                    oCmd.CommandText = sQuery
                    oCmd.ExecuteNonQuery()

                Next

            Finally
            End Try
            oTrans.Commit()
            oConnection.Close()


            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()

            oApp.SaveTextToFile("Method : " & _
                            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                            " Exception Path : " & _
                            HttpContext.Current.Request.RawUrl & " - " & _
                            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception("Failed to Save SaveDeafaultMedicine.", ex)
        Finally
            oCmd.Dispose()
            oConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns up to 50 distinct generic code/name pairs from active EXTMEDICINE rows, optionally
    ''' narrowed by a substring of the generic description. Docode and GenericCode do not affect the
    ''' query.
    ''' </summary>
    Public Function GetExternalGenAllergics(ByVal sWord As String, Optional ByVal Docode As String = "", Optional ByVal GenericCode As String = "")

        Dim oApp As AppSettings = New AppSettings()
        Dim oConnection As OleDbConnection = New OleDbConnection()
        Dim oCmd As New OleDbCommand()

        Dim oDataTable As New DataTable


        Dim SQLStr As String = ""

        Dim sCondition As String = ""

        Try

            oConnection.ConnectionString = oApp.GetConnectionString()
            oConnection.Open()
            sClinicalUser = oApp.GetClinicalUser()

            oCmd.Connection = oConnection


            SQLStr = SQLStr & "   SELECT     distinct A.EMC_GEN_CODE,"

            SQLStr = SQLStr & "   A.EMC_GENERIC_DESC GenericName      "

            SQLStr = SQLStr & "   FROM EXTMEDICINE A"

            SQLStr = SQLStr & "   WHERE  A.EMC_ACTIVE = 'Y'  "

            If sWord <> "" Then
                ' The term is trimmed and uppercased, then wrapped in '%' on the database side.
                ' That keeps the user text a single bound value instead of part of the SQL string.
                ' An empty sWord adds no filter at all.
                SQLStr = SQLStr & " and EMC_GENERIC_DESC like '%' || ? || '%'"
                oCmd.Parameters.AddWithValue("?", sWord.ToUpper.Trim)
            End If

            SQLStr = SQLStr & "   ORDER BY GenericName"
            ' ROWNUM is applied in an outer query so the limit takes effect after ORDER BY,
            ' keeping the first 50 names alphabetically. A ROWNUM inside the sorted query would
            ' cut 50 unordered rows before sorting.
            SQLStr = "SELECT * FROM (" & SQLStr & ") WHERE ROWNUM <= 50"


            oCmd.CommandText = SQLStr

            ' DataTable.Load drains the reader, and the Using block closes it before the
            ' connection is closed.
            Using oOleDbDataReader As OleDbDataReader = oCmd.ExecuteReader
                oDataTable.Load(oOleDbDataReader)
            End Using

            oConnection.Close()

            Return oDataTable

        Catch ex As Exception

            oApp.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                    " Exception Path : " & _
                    HttpContext.Current.Request.RawUrl & " - " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Errors are swallowed after logging, so callers must treat Nothing as a failed lookup
            ' rather than an empty result.
            Return Nothing

        Finally
            oCmd.Dispose()
            oConnection.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Lists up to 50 active external medicines with serial number, code, generic code and name,
    ''' and a display name. The list can be restricted to one generic code and/or a search term.
    ''' </summary>
    Public Function GetExtMedicineforAllergy(ByVal sWord As String, Optional ByVal Docode As String = "", Optional ByVal GenericCode As String = "")

        Dim oApp As AppSettings = New AppSettings()
        Dim oConnection As OleDbConnection = New OleDbConnection()
        Dim oCmd As New OleDbCommand()

        Dim oDataTable As New DataTable


        Dim SQLStr As String = ""

        Dim sCondition As String = ""

        Try

            oConnection.ConnectionString = oApp.GetConnectionString()
            oConnection.Open()
            sClinicalUser = oApp.GetClinicalUser()

            oCmd.Connection = oConnection
            ' ROW_NUMBER follows the sort by EMC_MED_DESC and the cap keeps the first rows of
            ' that sort, so SLNO runs from 1 to n over the rows returned.
            SQLStr = SQLStr & "         SELECT   ROW_NUMBER () OVER (ORDER BY A.EMC_MED_DESC) SLNO, A.EMN_CODE ItemCode,"



            SQLStr = SQLStr & "  A.EMC_GENERIC_DESC GenericName,"
            SQLStr = SQLStr & "  A.EMC_GEN_CODE,"
            SQLStr = SQLStr & "  A.EMC_MED_DESC"

            ' DECODE against NULL appends " - " and the packing size only when one exists. A
            ' description "ABC" with packing "10" shows as "ABC - 10"; with no packing it stays
            ' "ABC".
            SQLStr = SQLStr & "  || DECODE (A.EMC_PACKINGSIZE, NULL, '', ' - ' || A.EMC_PACKINGSIZE)"
            SQLStr = SQLStr & "  ItemName"

            SQLStr = SQLStr & "  FROM EXTMEDICINE A"



            SQLStr = SQLStr & "  WHERE"

            SQLStr = SQLStr & "  A.EMC_ACTIVE = 'Y'"

            ' This parameter is added before the search-term parameter because its placeholder
            ' comes first in the SQL; swapping the two blocks would bind the values to the wrong
            ' columns.
            If GenericCode <> "" Then
                SQLStr = SQLStr & "    and EMC_GEN_CODE = ?"
                oCmd.Parameters.AddWithValue("?", GenericCode)
            End If

            If sWord <> "" Then

                SQLStr = SQLStr & " and "

                ' The search matches against a composed string of drug code, description, packing
                ' size and manufacturer, each present part joined by " - ". A term can therefore
                ' hit any of them. Code "D1", description "ABC" and manufacturer "M" with no
                ' packing give "D1 - ABC - M".
                SQLStr = SQLStr & "  DECODE (A.EMC_DRG_CODE, NULL, '', A.EMC_DRG_CODE || ' - ') "

                SQLStr = SQLStr & "    || A.EMC_MED_DESC"
                SQLStr = SQLStr & "    || DECODE (A.EMC_PACKINGSIZE,"
                SQLStr = SQLStr & "               NULL, '',"
                SQLStr = SQLStr & "    ' - ' || A.EMC_PACKINGSIZE)"

                SQLStr = SQLStr & "    || DECODE (A.EMC_MANUFACTURER,"
                SQLStr = SQLStr & "               NULL, '',"
                SQLStr = SQLStr & "    ' - ' || A.EMC_MANUFACTURER) LIKE '%' || ? || '%'"
                oCmd.Parameters.AddWithValue("?", sWord.ToUpper.Trim)

            End If


            SQLStr = SQLStr & " ORDER BY EMC_MED_DESC"
            SQLStr = "SELECT * FROM (" & SQLStr & ") WHERE ROWNUM <= 50"


            oCmd.CommandText = SQLStr

            Using oOleDbDataReader As OleDbDataReader = oCmd.ExecuteReader
                oDataTable.Load(oOleDbDataReader)
            End Using

            oConnection.Close()

            Return oDataTable

        Catch ex As Exception

            oApp.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                    " Exception Path : " & _
                    HttpContext.Current.Request.RawUrl & " - " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            oCmd.Dispose()
            oConnection.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns up to 50 distinct generics linked to the template whose CO_CODE equals TempCode,
    ''' with their names and aliases from Medgencomb. They can be filtered by name and, when
    ''' AllergyItemDisplay is False, can exclude generics the patient is recorded as allergic to.
    ''' </summary>
    Public Function GettemplateGenericItems(ByVal PatientNo As String, ByVal TempCode As String, Optional ByVal DoCode As String = "", Optional ByVal Filter As String = "", Optional ByVal AllergyItemDisplay As Boolean = True)

        Dim oApp As AppSettings = New AppSettings()
        Dim oConnection As OleDbConnection = New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim SQLStr As String = ""

        Dim oDataTable As New DataTable
        Dim sCondition As String = ""

        Try

            oConnection.ConnectionString = oApp.GetConnectionString()
            oConnection.Open()
            sClinicalUser = oApp.GetClinicalUser()

            oCmd.Connection = oConnection

            If DoCode.Length > 0 Then

                SQLStr = "   SELECT distinct A.CON_CMCODE GenericCode,  C.CMC_DESC GenericName,C.CMC_ALIAS GenericAlias"

                SQLStr = SQLStr & " FROM COMMONMEDICINEdetl A, Medgencomb C,COMMONMEDICINEMAST B where  "
                SQLStr = SQLStr & "   A.CON_CMCODE = C.CM_CODE AND A.CO_CODE=B.CO_CODE "
                SQLStr = SQLStr & "     AND A.CO_CODE=?  "
                oCmd.Parameters.AddWithValue("?", TempCode & "")

                ' Both the column and the term are uppercased, so the name filter is a
                ' case-insensitive substring match. A Nothing filter is skipped rather than
                ' dereferenced.
                If Not Filter Is Nothing AndAlso Filter.Length > 0 Then
                    SQLStr = SQLStr & "           and upper(C.CMC_DESC) like '%' || ? || '%' "
                    oCmd.Parameters.AddWithValue("?", Filter.ToUpper)
                End If

                If Not AllergyItemDisplay Then
                    ' Excludes generics listed directly in the patient's allergies (cm_code), plus
                    ' combinations whose detail rows contain an allergic ingredient (ge_code). NVL
                    ' replaces NULL codes with 'N' because a NULL inside a NOT IN list makes the
                    ' test unknown for every row, which would hide all results. The table name is
                    ' prefixed with sClinicalUser, set a few lines earlier, and the two pt_no
                    ' placeholders each need their own PatientNo parameter.
                    SQLStr = SQLStr & " AND A.CON_CMCODE not in (select nvl(cm_code,'N') from " & sClinicalUser & "patientallergies where pt_no=? " & _
                                                    " union all select CM_CODE from medcombdetl where ge_code in (SELECT NVL(GE_code,'N')  FROM " & sClinicalUser & "patientallergies where pt_no=?))"
                    oCmd.Parameters.AddWithValue("?", PatientNo & "")
                    oCmd.Parameters.AddWithValue("?", PatientNo & "")
                End If

                SQLStr = SQLStr & "          order by C.CMC_DESC  "
            Else
                SQLStr = "   SELECT distinct A.CON_CMCODE GenericCode,  C.CMC_DESC GenericName,C.CMC_ALIAS GenericAlias"

                SQLStr = SQLStr & " FROM COMMONMEDICINEdetl A, Medgencomb C,COMMONMEDICINEMAST B where  "
                SQLStr = SQLStr & "   A.CON_CMCODE = C.CM_CODE AND A.CO_CODE=B.CO_CODE "
                SQLStr = SQLStr & "     AND A.CO_CODE=? "
                oCmd.Parameters.AddWithValue("?", TempCode & "")
                If Not Filter Is Nothing AndAlso Filter.Length > 0 Then
                    SQLStr = SQLStr & "           and upper(C.CMC_DESC) like '%' || ? || '%' "
                    oCmd.Parameters.AddWithValue("?", Filter.ToUpper)
                End If


                If Not AllergyItemDisplay Then
                    SQLStr = SQLStr & " AND A.CON_CMCODE not in (select nvl(cm_code,'N') from " & sClinicalUser & "patientallergies where pt_no=? " & _
                                                    " union all select CM_CODE from medcombdetl where ge_code in (SELECT NVL(GE_code,'N')  FROM " & sClinicalUser & "patientallergies where pt_no=?))"
                    oCmd.Parameters.AddWithValue("?", PatientNo & "")
                    oCmd.Parameters.AddWithValue("?", PatientNo & "")
                End If

                SQLStr = SQLStr & "          order by  C.CMC_DESC  "
            End If
            ' The 50-row cap wraps the ordered query so it keeps the first 50 generics by name.
            SQLStr = "SELECT * FROM (" & SQLStr & ") WHERE ROWNUM <= 50"

            oCmd.CommandText = SQLStr

            Using oOleDbDataReader As OleDbDataReader = oCmd.ExecuteReader
                oDataTable.Load(oOleDbDataReader)
            End Using

            oConnection.Close()

            Return oDataTable

        Catch ex As Exception

            oApp.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                    " Exception Path : " & _
                    HttpContext.Current.Request.RawUrl & " - " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            oCmd.Dispose()
            oConnection.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns frequency sub-detail descriptions for one frequency code. With FMNTime it returns
    ''' description, default time, edit flag and code for that exact time; without it, only the
    ''' distinct descriptions. Unlike the searches above, the result has no row cap.
    ''' </summary>
    Public Function GetDosageDesc(ByVal FMCode As String, Optional ByVal Filter As String = "", Optional ByVal FMNTime As String = "") As DataTable


        Dim oApp As AppSettings = New AppSettings()
        Dim oConnection As OleDbConnection = New OleDbConnection()
        Dim oCmd As New OleDbCommand()

        Dim oDataTable As New DataTable


        Dim SQLStr As String = ""

        Dim sCondition As String = ""

        Try

            oConnection.ConnectionString = oApp.GetConnectionString()
            oConnection.Open()
            sClinicalUser = oApp.GetClinicalUser()

            oCmd.Connection = oConnection
            If FMNTime <> "" Then
                SQLStr = "SELECT FSC_DESC,FSC_deftime,FSC_EDITREQ ,FM_CODE FROM FREQSUBDETL WHERE FM_CODE=?"
                oCmd.Parameters.AddWithValue("?", FMCode & "")
                SQLStr = SQLStr & " AND FMN_TIME=TO_DATE(?,'dd/mm/yyyy hh:mi:ss AM')"
                ' FMNTime is parsed by CDate using the current culture, then reformatted with the
                ' invariant culture into a 12-hour pattern that the Oracle mask reads back. A
                ' 14:05 time becomes "02:05:00 PM" in the time part. A string CDate cannot parse
                ' throws, and the method then returns Nothing.
                oCmd.Parameters.AddWithValue("?", CDate(FMNTime).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            Else
                SQLStr = "SELECT DISTINCT(FSC_DESC) FROM FREQSUBDETL WHERE FM_CODE=?"
                oCmd.Parameters.AddWithValue("?", FMCode & "")
            End If

            ' The filter applies in both branches; its parameter comes after the code, and after
            ' the time when one is given, matching the placeholder order.
            If Filter <> "" Then
                SQLStr = SQLStr & " AND upper(FSC_DESC) like '%' || ? || '%'  "
                oCmd.Parameters.AddWithValue("?", Filter.ToUpper)
            End If

            SQLStr = SQLStr & " ORDER BY FSC_DESC "
            oCmd.CommandText = SQLStr

            Using oOleDbDataReader As OleDbDataReader = oCmd.ExecuteReader
                oDataTable.Load(oOleDbDataReader)
            End Using

            oConnection.Close()

            Return oDataTable

        Catch ex As Exception


            oApp.SaveTextToFile("Method : " & _
                System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                " Exception Path : " & _
                HttpContext.Current.Request.RawUrl & " - " & _
                System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' As with the other lookups, a failure is logged and reported to the caller only as
            ' Nothing.
            Return Nothing
        Finally
            oCmd.Dispose()
            oConnection.Dispose()

        End Try

    End Function
#End Region


End Class
