' Lookup queries for a medicine-ordering screen: frequencies, routes, fluid types, remarks,
' medicine categories, medicine templates and the items inside a template, plus a save routine for
' a doctor's favourite medicines. Every method builds Oracle-dialect SQL by concatenating
' quote-doubled values, runs it on a fresh connection from AppSettings and closes it before
' returning. The read methods load the whole result into a DataTable; on any exception they log
' through SaveTextToFile and return Nothing instead of throwing, so callers must check for Nothing
' as well as for an empty table. Each method also reassigns the shared sClinicalUser field before
' using it as a schema prefix. SaveFavouriteMedicine instead runs all of its statements in one
' transaction and rethrows on failure.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Web


Partial Public Class MedicineDAL


#Region "Variables"
#End Region

#Region "Function To Get The Frequency By Code"

	''' <summary>
	''' Get the Frequency From Dosage Master 
	''' </summary>
	''' <param name="sFilter">Frequency Code</param>
	''' <returns>Datatable</returns>
	''' <remarks></remarks>
	Function GetFrequencyByCode(Optional ByVal sFilter As String = "") As DataTable
		' AppSettings supplies the connection string and the clinical-user prefix; a new instance
		' is built on every call.
		Dim Configs As AppSettings = New AppSettings
		Dim conn As New OleDbConnection
		Dim cmd As New OleDbCommand
		Dim dt As New DataTable
		Dim sSQL As String = ""
		Dim RetVal As String = ""
		Try
			conn.ConnectionString = Configs.GetConnectionString
			conn.Open()
			' sClinicalUser is pasted straight in front of table names with nothing added between
			' them, so any separator the schema prefix needs must come from the configured value.
			sClinicalUser = Configs.GetClinicalUser
			cmd.Connection = conn
			sSQL = " Select A.FM_CODE,A.DS_CODE, A.DSC_DESC, A.DSC_ALIAS, A.QTY, A.DURATION, A.DURTYPE,nvl(A.DSC_AUTOFREQTIMECHANGE,'N') AUTOTIMECHANGE, "
			' dosagecount is 'Y' when at least one freqsubdetl row shares this frequency's fm_code
			' and 'N' when there are none, so callers get a flag rather than a number.
			sSQL &= "  decode((select count(*) from freqsubdetl where freqsubdetl.fm_code(+)=A.fm_code),0,'N','Y') dosagecount"
			sSQL &= " from " & sClinicalUser & "dosagemast A where"
			' This is an exact match on DS_CODE, not a substring search, so a partial code returns
			' no rows; doubling each quote keeps a value such as O'D inside the literal as 'O''D'.
			sSQL &= "  A.DS_CODE='" & Replace(sFilter, "'", "''") & "' and "
			sSQL &= "   DSC_Status='Y' order by DSC_ALIAS "
			cmd.CommandText = sSQL
			Using Reader As OleDbDataReader = cmd.ExecuteReader
				dt.Load(Reader)
			End Using
			' Close runs only on success; on an exception the Dispose in Finally is what closes
			' the connection.
			conn.Close()
			Return dt
		Catch ex As Exception
			Configs.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & _
			MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
			' Returning Nothing rather than an empty DataTable is how callers tell a failed query
			' from one that found no rows.
			Return Nothing
		Finally
			cmd.Dispose()
			conn.Dispose()
		End Try
	End Function

#End Region

#Region "Function To Get The Route By Code"

	''' <summary>
	''' Get the Route From Med Route 
	''' </summary>
	''' <param name="sFilter">Route Code</param>
	''' <returns>Datatable</returns>
	''' <remarks></remarks>
	Function GetRoute(Optional ByVal sFilter As String = "") As DataTable
		Dim Configs As AppSettings = New AppSettings
		Dim conn As New OleDbConnection
		Dim cmd As New OleDbCommand
		Dim dt As New DataTable
		Dim sSQL As String = ""
		Dim RetVal As String = ""
		Try
			conn.ConnectionString = Configs.GetConnectionString
			conn.Open()
			sClinicalUser = Configs.GetClinicalUser
			cmd.Connection = conn
			sSQL = " Select MR_CODE, MR_DESC, MR_ALIAS from medroute where "
			' Both sides are upper-cased, so the match ignores case; with an empty filter the
			' pattern becomes '%%', which lists every active route.
			sSQL &= " upper(MR_DESC) like '%" & Replace(sFilter.ToUpper, "'", "''") & "%' and "
			' Rows are sorted by alias, not by the description the filter was matched against.
			sSQL &= "   MR_STATUS='Y' order by MR_ALIAS "
			cmd.CommandText = sSQL
			Using Reader As OleDbDataReader = cmd.ExecuteReader
				dt.Load(Reader)
			End Using
			conn.Close()
			Return dt
		Catch ex As Exception
			Configs.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & _
			MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
			Return Nothing
		Finally
			cmd.Dispose()
			conn.Dispose()
		End Try
	End Function

#End Region

#Region "Function To Get The Fluids Type By Code"

	''' <summary>
	''' Get the Fluids Type From Fluids Type Master 
	''' </summary>
	''' <param name="sFilter">Fluids Type Code</param>
	''' <returns>Datatable</returns>
	''' <remarks></remarks>
	Function GetFluidsType(Optional ByVal sFilter As String = "") As DataTable
		Dim Configs As AppSettings = New AppSettings
		Dim conn As New OleDbConnection
		Dim cmd As New OleDbCommand
		Dim dt As New DataTable
		Dim sSQL As String = ""
		Dim RetVal As String = ""
		Try
			conn.ConnectionString = Configs.GetConnectionString
			conn.Open()
			sClinicalUser = Configs.GetClinicalUser
			cmd.Connection = conn
			' A null FTN_RATE comes back as 0 under the column name Rate, so callers can read it
			' as a number without a null check.
			sSQL = " Select FTN_CODE, FTC_DESC,nvl(FTN_RATE,0) Rate from " & sClinicalUser & "FLUIDTYPEMAST where "
			sSQL &= " upper(FTC_DESC) like '%" & Replace(sFilter.ToUpper, "'", "''") & "%' and "
			sSQL &= "   FTC_STATUS='Y' order by FTC_DESC "
			cmd.CommandText = sSQL
			Using Reader As OleDbDataReader = cmd.ExecuteReader
				dt.Load(Reader)
			End Using
			conn.Close()
			Return dt
		Catch ex As Exception
			Configs.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & _
			MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
			Return Nothing
		Finally
			cmd.Dispose()
			conn.Dispose()
		End Try
	End Function

#End Region

#Region "Function To Get Remarks"

	''' <summary>
	''' Get the Remarks From Remarks Master 
	''' </summary>
	''' <param name="sFilter">Remarks Filter</param>
	''' <returns>Datatable</returns>
	''' <remarks></remarks>
	Public Function GetRemarks(Optional ByVal sFilter As String = "", Optional ByVal _RegionalLang As String = "N") As DataTable
		Dim Configs As AppSettings = New AppSettings
		Dim conn As New OleDbConnection
		Dim cmd As New OleDbCommand
		' The regional-language path uses the OracleClient provider and a separate connection
		' string, while the default path uses OleDb; only one of the two connections is opened on
		' each call.
		Dim conn1 As New OracleClient.OracleConnection
		Dim cmd1 As New OracleClient.OracleCommand
		Dim dt As New DataTable
		Dim sSQL As String = ""
		Dim RetVal As String = ""
		Try
			sClinicalUser = Configs.GetClinicalUser
			' regional language
			If _RegionalLang = "Y" Then
				conn1.ConnectionString = Configs.GetConnectionStringForFunc
				conn1.Open()
				cmd1.Connection = conn1
			Else
				conn.ConnectionString = Configs.GetConnectionString
				conn.Open()
				cmd.Connection = conn
			End If
			sSQL = " SELECT rm_code, "
			sSQL &= "       rmc_alias, "
			' regional language
			If _RegionalLang = "Y" Then
				' The regional text is aliased to rmc_desc, so both branches return the same three
				' column names and callers can bind either result the same way.
				sSQL &= "       RMC_REMARKREGLANG rmc_desc "
			Else
				' INITCAP turns the stored description into title case, so "BEFORE FOOD" comes
				' back as "Before Food".
				sSQL &= "       INITCAP (rmc_desc) rmc_desc "
			End If
			sSQL &= "  FROM " & sClinicalUser & " remarks "
			sSQL &= " WHERE RMC_STATUS = 'Y' "
			If _RegionalLang = "Y" Then
				' On the regional path the filter is matched against the regional-language text,
				' and results are sorted by that text instead of by alias.
				sSQL &= "and UPPER(RMC_REMARKREGLANG) LIKE '%" & Replace(sFilter.ToUpper, "'", "''") & "%' "
				sSQL &= " order by RMC_REMARKREGLANG "
				cmd1.CommandText = sSQL
				Using Reader As OracleClient.OracleDataReader = cmd1.ExecuteReader
					dt.Load(Reader)
				End Using
				conn1.Close()
			Else
				' Example: sFilter "o'd" becomes "O'D", then "O''D", giving the condition LIKE
				' '%O''D%'.
				sSQL &= "and UPPER(rmc_desc) LIKE '%" & Replace(sFilter.ToUpper, "'", "''") & "%' "
				sSQL &= " order by rmc_alias "
				cmd.CommandText = sSQL
				Using Reader As OleDbDataReader = cmd.ExecuteReader
					dt.Load(Reader)
				End Using
				conn.Close()
			End If

			Return dt
		Catch ex As Exception
			Configs.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & _
			MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
			Return Nothing
		Finally
			' All four objects are disposed whichever branch ran; the connection that was never
			' opened is disposed as well.
			cmd.Dispose()
			conn.Dispose()
			cmd1.Dispose()
			conn1.Dispose()
		End Try
	End Function

#End Region

#Region "Function To Get Medicine Templates"

    ''' <summary>
    ''' Get the Medicine Templates From Medicine Templates Master 
    ''' </summary>
    ''' <param name="DoCode">DOCTOR Code</param>
    ''' <returns>Datatable</returns>
    ''' <remarks></remarks>
    Public Function GetMedicineTemplates(Optional ByVal DoCode As String = "", Optional ByVal DpCode As String = "") As DataTable
        Dim Configs As AppSettings = New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim RetVal As String = ""
        Try
            conn.ConnectionString = Configs.GetConnectionString
            conn.Open()
            sClinicalUser = Configs.GetClinicalUser
            cmd.Connection = conn
            ' NVL turns a null COC_STATUS into 'N', so templates with no status are excluded along
            ' with inactive ones.
            sSQL = " Select CO_CODE, COC_Desc MedicineTemplateName, DO_CODE, DP_CODE From COMMONMEDICINEMAST Where NVL(COC_STATUS,'N')='Y'  "
            ' Each filter is added only when non-empty: with both codes empty every active
            ' template is returned, and with both set a template must match the doctor and the
            ' department.
            If DoCode.Length > 0 Then
                sSQL = sSQL & " and Do_code = '" & Replace(DoCode, "'", "''") & "' "
            End If
            If DpCode.Length > 0 Then
                sSQL = sSQL & " and Dp_code = '" & Replace(DpCode, "'", "''") & "' "
            End If

            sSQL &= " order by COC_DESC ASC "
            cmd.CommandText = sSQL
            Using Reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(Reader)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            Configs.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & _
            MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

#End Region

#Region "Function To Get Medicine Templates Items"

    ''' <summary>
    ''' Get the Medicine Templates Items From  Master 
    ''' </summary>
    ''' <param name="CommonMedCode">COMMON medicine Code</param>
    ''' <returns>Datatable</returns>
    ''' <remarks></remarks>
    Public Function GetMedTemplatesItems(ByVal CommonMedCode As String) As DataTable
        Dim Configs As AppSettings = New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim RetVal As String = ""
        Try
            conn.ConnectionString = Configs.GetConnectionString
            conn.Open()
            sClinicalUser = Configs.GetClinicalUser
            cmd.Connection = conn
            ' Returns one row per item of the template given by CommonMedCode, joining the item
            ' with its category, generic, frequency, route and remark names.
            sSQL = " SELECT meddesc.it_code ItemCode, "
            sSQL &= "       meddesc.itc_desc ItemName,  MEDDESC.ITC_DESCPRINT ItemPrintName, "
            sSQL &= "       medcategory.mcc_alias ItemAlias, "
            sSQL &= "       medgencomb.cmc_desc GenericName, "

            sSQL &= "       medcategory.mc_code CategoryCode, "
            sSQL &= "       medgencomb.cm_code GenericCode, "
            sSQL &= "       con_qty Quantity, "
            sSQL &= "       con_dscode  FreqCode, "
            sSQL &= "       dsc_desc Frequency, "
            sSQL &= "       Con_rmcode CommonMedRemarkCode, " & _
                    "  con_mrcode CommonMedRouteCode , "
            sSQL &= "       mr_desc RouteName, "
            sSQL &= "       rmc_desc Remarks, "
            ' QtyDefVal is 2.5 when ITC_CAT_TYPE is 'S' and 1 otherwise; a null category type
            ' counts as 'G', so it also gives 1.
            sSQL &= "       DECODE (NVL (ITC_CAT_TYPE, 'G'), 'S', 2.5, 1) QtyDefVal, "
            sSQL &= "       InsulinDosage, "
            sSQL &= "       NVL (ITC_CAT_TYPE, 'G') CatType, "
            sSQL &= "       CON_DAYS, "
            sSQL &= "       CON_NUMBER "
            sSQL &= "  FROM meddesc, "
            sSQL &= "       medcategory, "
            sSQL &= "       medgencomb, "
            sSQL &= "       commonmedicinemast, "
            sSQL &= "       commonmedicinedetl, "
            sSQL &= "       " & sClinicalUser & "dosagemast, "
            sSQL &= "       medroute, "
            sSQL &= "       " & sClinicalUser & "remarks "
            ' The joins to meddesc, medcategory, medgencomb and the template tables are inner
            ' joins, so a template line whose item is missing, or not active per itc_status, drops
            ' out of the result.
            sSQL &= " WHERE     meddesc.mc_code = medcategory.mc_code "
            sSQL &= "       AND meddesc.cm_code = medgencomb.cm_code "
            ' The (+) marks Oracle outer joins: a template line with no frequency, remark or route
            ' code still appears, with a null Frequency, Remarks or RouteName.
            sSQL &= "       AND commonmedicinedetl.con_dscode = dosagemast.ds_code(+) "
            sSQL &= "       AND commonmedicinedetl.con_rmcode = remarks.rm_code(+) "
            sSQL &= "       AND commonmedicinedetl.con_mrcode = medroute.mr_code(+) "
            sSQL &= "       AND meddesc.itc_status = 'Y' "
            sSQL &= "       AND meddesc.it_code = commonmedicinedetl.it_code "
            sSQL &= "       AND commonmedicinemast.co_code = commonmedicinedetl.co_code "
            ' There is no ORDER BY, so the items come back in whatever order the database
            ' produces.
            sSQL &= "       AND commonmedicinemast.co_code = '" & Replace(CommonMedCode, "'", "''") & "' "

            cmd.CommandText = sSQL
            Using Reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(Reader)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            Configs.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & _
            MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

#End Region

    ' FOR GETTING THE LIST OF MEDICINE CATEGORY
#Region "Function To Get medicine Categories"

    ''' <summary>
    ''' Get the medicine Category From medicine Category Master 
    ''' </summary>
    ''' <param name="sFilter">MEDCATCODE</param>
    ''' <returns>Datatable</returns>
    ''' <remarks></remarks>
    Public Function GetMedCategory(Optional ByVal sFilter As String = "") As DataTable
        Dim Configs As AppSettings = New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim RetVal As String = ""
        Try
            conn.ConnectionString = Configs.GetConnectionString
            conn.Open()
            sClinicalUser = Configs.GetClinicalUser
            cmd.Connection = conn
            sSQL = " select MC_CODE MEDCATCODE,MCC_DESC MEDCATDESC,MCC_STATUS MEDSTATUS "
            sSQL &= " FROM medcategory "
            ' Unlike the route and fluid lookups, neither side is upper-cased here, so the filter
            ' is compared in the case the caller supplies.
            sSQL &= " WHERE MCC_STATUS='Y' AND MCC_DESC like '%" & Replace(sFilter, "'", "''") & "%' Order by MCC_DESC "
            cmd.CommandText = sSQL
            Using Reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(Reader)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            Configs.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & _
            MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

#End Region

#Region "Save the Favourite Groups - new logic changed on 11 dec 2018"
    ''' <summary>
    ''' Applies the favourite flag of each medicine in the list for its doctor and consult type: the
    ''' existing favourite row is always deleted, then re-inserted only when Favourites is True. The
    ''' doctor's generic-level favourite row in drgeneric is kept in step, and the item's default
    ''' route, strength and unit may also be updated.
    ''' </summary>
    Public Function SaveFavouriteMedicine(ByVal _MedicineDtoList As List(Of MedicineDto), _
                                          ByVal bExternalMedicine As Boolean, Optional ConsultType As String = "O") As Boolean
        Dim Configs As AppSettings = New AppSettings
        Dim DBFuncs As New ClassDbFunctions
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim lNewMedCode As Long
        Dim sSQL As String
        Dim Trans As OleDbTransaction
        Dim Retval As String
        Dim Result As Boolean
        sSQL = ""
        Dim k As Integer = 0
        Try
            sClinicalUser = Configs.GetClinicalUser
            conn.ConnectionString = Configs.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' One transaction covers every DTO in the list, so a failure on any item undoes the
            ' changes already made for the earlier ones.
            Trans = conn.BeginTransaction
            cmd.Transaction = Trans

            For Each _MedicineDto As MedicineDto In _MedicineDtoList
                ' Deleting first, then inserting when the item is still a favourite, turns the
                ' save into a replace: re-saving overwrites the old frequency, period and remarks,
                ' and unticking just removes the row.
                sSQL = "DELETE FROM  drmedicine WHERE DO_CODE='" & Replace(_MedicineDto.DoctorCode, "'", "''") & "' "
                If bExternalMedicine Then
                    ' External medicines are keyed by the numeric EMN_CODE, written without
                    ' quotes, while internal ones are keyed by the quoted IT_CODE.
                    sSQL = sSQL & "AND EMN_CODE=" & CStr(_MedicineDto.ExternalMedicineCode) & " "
                Else
                    sSQL = sSQL & "AND IT_CODE='" & Replace(_MedicineDto.MedicineCode, "'", "''") & "' "
                End If
                ' The consult type that is matched here and written below comes from each DTO, so
                ' one list can touch rows of different consult types.
                sSQL = sSQL & " AND CONSULT_TYPE='" & Replace(_MedicineDto.ConsultType, "'", "''") & "'"
                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()

                If bExternalMedicine = False Then
                    sSQL = "select count(meddesc.cm_code) from drmedicine,meddesc where drmedicine.do_code='" & Replace(_MedicineDto.DoctorCode, "'", "''") & "' and meddesc.cm_code=(select cm_code from meddesc "
                    ' This count runs after the drmedicine delete above, in the same transaction,
                    ' so it counts the doctor's other favourite items of the same generic; with
                    ' none left the generic stops being a favourite.
                    sSQL = sSQL & "where it_code='" & Replace(_MedicineDto.MedicineCode, "'", "''") & "') and drmedicine.it_code=meddesc.it_code"
                    cmd.CommandText = sSQL
                    ' Example: a doctor who had two favourite items of one generic and unticks one
                    ' still has a count of 1, so the drgeneric row stays; unticking the second
                    ' gives 0 and removes it.
                    If cmd.ExecuteScalar = 0 Then
                        sSQL = "DELETE FROM  drgeneric WHERE DO_CODE='" & Replace(_MedicineDto.DoctorCode, "'", "''") & "' "
                        sSQL = sSQL & "AND cm_code=(select cm_code from meddesc where it_code='" & Replace(_MedicineDto.MedicineCode, "'", "''") & "') "
                        cmd.CommandText = sSQL
                        cmd.ExecuteNonQuery()
                    End If
                End If

                If _MedicineDto.Favourites = True Then
                    sSQL = " Insert Into drmedicine( "
                    If bExternalMedicine Then
                        sSQL &= "EMN_CODE,"
                    Else
                        sSQL &= "IT_CODE,"
                    End If
                    sSQL &= "DO_CODE,DS_CODE,PERIOD_TYPE, "
                    sSQL &= "PERIOD,RM_CODE,CONSULT_TYPE,Remarks,DOSAGEQTY,UN_CODE,US_CODE,DMD_EDTDATE "
                    sSQL &= ")Values("
                    If bExternalMedicine Then
                        sSQL = sSQL & CStr(_MedicineDto.ExternalMedicineCode) & ", "
                    Else
                        sSQL = sSQL & "'" & Replace(_MedicineDto.MedicineCode, "'", "''") & "', "
                    End If
                    sSQL = sSQL & "'" & Replace(_MedicineDto.DoctorCode, "'", "''") & "' ,'"
                    sSQL = sSQL & "" & Replace(_MedicineDto.FrequencyCode, "'", "''") & "','"
                    sSQL = sSQL & "" & Replace(_MedicineDto.PeriodType, "'", "''") & "','"
                    sSQL = sSQL & "" & Replace(_MedicineDto.Period, "'", "''") & "','"
                    sSQL = sSQL & "" & Replace(_MedicineDto.RemarksCode, "'", "''") & "','"
                    sSQL = sSQL & "" & Replace(_MedicineDto.ConsultType, "'", "''") & "','"
                    sSQL = sSQL & "" & _MedicineDto.Remarks.Replace("'", "''") & "','"
                    sSQL = sSQL & "" & Replace(_MedicineDto.Dosage, "'", "''") & "','"
                    sSQL = sSQL & "" & Replace(_MedicineDto.UnCode, "'", "''") & "','"
                    ' The editing user is taken from the web session's UserCode, and the edit time
                    ' comes from the database clock through sysdate.
                    sSQL = sSQL & "" & System.Web.HttpContext.Current.Session("UserCode") & "',sysdate"
                    sSQL = sSQL & ") "
                    cmd.CommandText = sSQL
                    cmd.ExecuteNonQuery()

                    If bExternalMedicine = False Then
                        ' The count holds how many drgeneric rows the doctor already has for this
                        ' item's generic; the insert below runs only when it is zero, so the
                        ' generic is recorded once however many of its items are favourites.
                        sSQL = "select count(cm_code) from drgeneric where do_code='" & Replace(_MedicineDto.DoctorCode, "'", "''") & "' and cm_code=(select cm_code from meddesc where it_code='" & Replace(_MedicineDto.MedicineCode, "'", "''") & "')"
                        cmd.CommandText = sSQL
                        lNewMedCode = cmd.ExecuteScalar
                        If lNewMedCode = 0 Then
                            sSQL = "insert into drgeneric(DO_CODE,CM_CODE,DP_CODE)Values("
                            sSQL = sSQL & "'" & Replace(_MedicineDto.DoctorCode, "'", "''") & "' ,(select cm_code from meddesc where it_code='" & Replace(_MedicineDto.MedicineCode, "'", "''") & "'),"
                            ' The department code is not in the DTO; it is looked up through the
                            ' doctor's speciality inside the insert.
                            sSQL = sSQL & "(select dp_code from doctor,speciality where doctor.sp_code=speciality.sp_code and doctor.do_code='" & Replace(_MedicineDto.DoctorCode, "'", "''") & "')"
                            sSQL = sSQL & ") "

                            cmd.CommandText = sSQL
                            cmd.ExecuteNonQuery()
                        End If
                    End If

                    ' MEDDESC is updated only when at least one of the three defaults is
                    ' non-empty, and the update runs only for items being marked as favourites.
                    If _MedicineDto.DefaultRouteCode <> String.Empty Or _MedicineDto.DefaultStrength <> String.Empty Or _MedicineDto.DefaultUOMCode <> String.Empty Then
                        sSQL = " UPDATE MEDDESC "
                        sSQL = sSQL & "   SET"
                        ' Route and strength each carry a trailing comma, and the unit column
                        ' always comes last without one, so the SET list is well formed for any
                        ' mix of supplied values.
                        If _MedicineDto.DefaultRouteCode <> String.Empty Then
                            sSQL = sSQL & " MR_CODE = '" & Replace(_MedicineDto.DefaultRouteCode, "'", "''") & "', "
                        End If
                        If _MedicineDto.DefaultStrength <> String.Empty Then
                            sSQL = sSQL & " ITC_STRENGTH = '" & Replace(_MedicineDto.DefaultStrength, "'", "''") & "', "
                        End If
                        ' The unit default is always written once the update runs: with route "R1"
                        ' and empty strength and unit, the statement sets MR_CODE='R1' and
                        ' UN_CODE_DOSAGE_DEFAULT=''.
                        sSQL = sSQL & " UN_CODE_DOSAGE_DEFAULT = '" & Replace(_MedicineDto.DefaultUOMCode, "'", "''") & "' "
                        sSQL = sSQL & " WHERE IT_CODE = '" & Replace(_MedicineDto.MedicineCode, "'", "''") & "' "
                        cmd.CommandText = sSQL
                        cmd.ExecuteNonQuery()
                    End If
                End If
            Next
            ' The commit happens only after every DTO has been processed, so the list is saved as
            ' a whole or not at all.
            Trans.Commit()
            conn.Close()
            Result = True
        Catch ex As Exception
            ' Trans is still Nothing if the failure came before BeginTransaction, for example
            ' while opening the connection; only a transaction that was actually started is rolled
            ' back.
            If Trans IsNot Nothing Then Trans.Rollback()
            Configs.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & _
            MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Unlike the lookup methods, a failed save is rethrown wrapped in a new exception, so
            ' callers see the error instead of a False result.
            Throw New Exception("Failed to Save SaveFavouriteMedicine.", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
        ' Because every failure path throws, execution reaches this line only after a commit, so
        ' the method never returns False.
        Return Result
    End Function
#End Region

End Class
