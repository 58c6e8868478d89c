' Data-access methods of PAssessmentDAL that read and write assessment room-rate summaries,
' anaesthesia scheme rates, patient type to room category mappings and diagnosis lists through
' OleDb, using Oracle SQL functions such as NVL, DECODE, sysdate and initcap. Each method builds
' its own AppSettings, opens its own connection from GetConnectionString, binds values to
' positional ? markers, and then either loads a DataTable or runs deletes and inserts inside one
' transaction. No state is shared between calls. On any exception a method logs through
' SaveTextToFile and returns Nothing or False instead of throwing. GetOPDiagnosis also calls
' TheaterDAL first to find today's visit key.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PAssessmentDAL


    ''' <summary>
    ''' Returns the anaesthesia rows in SURANESTHscheme for one surgery, room category, scheme and
    ''' anaesthesia code. Alongside the stored amount and percentage it returns two derived amounts:
    ''' that percentage applied to the general surgery rate and to the scheme surgery rate.
    ''' </summary>
    Public Function getAnesthSchemeRate(ByVal SurCode As String, ByVal RcCode As String, ByVal AnCode As String, ByVal ScCode As String) As DataTable

        Dim ObjAppset As New AppSettings
        Dim oDb As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""

        Try
            oDb.ConnectionString = ObjAppset.GetConnectionString()
            oDb.Open()

            cmd.Connection = oDb
            sql = "  SELECT          NVL (B.SRN_AMOUNT, 0) AMT, "
            sql = sql & "         NVL (B.SRN_PER, 0) PER, "
            ' When PER is 0 or null, DECODE gives 0. Otherwise the matching suroperation amount is
            ' multiplied by PER and divided by 100, so a base of 20000 with PER 15 gives 3000.
            ' This scalar subquery must match at most one row, or the statement fails and the
            ' method returns Nothing. If it matches no row, it yields NULL and so does
            ' PercentAmount.
            sql = sql & "         DECODE ( "
            sql = sql & "            NVL (B.SRN_PER, 0), "
            sql = sql & "            0, 0, "
            sql = sql & "            ( ( (SELECT NVL (SUROPERATION.SRN_AMOUNT, 0) "
            sql = sql & "                   FROM suroperation "
            sql = sql & "                  WHERE     SUROPERATION.SR_CODE = B.SR_CODE "
            sql = sql & "                        AND SUROPERATION.RC_CODE = B.RC_CODE "
            sql = sql & "                        AND SUROPERATION.SRC_MHCODE = B.SRC_MHCODE) "
            sql = sql & "               * B.SRN_PER) "
            sql = sql & "             / 100)) "
            sql = sql & "            AS PercentAmount, "
            ' Same calculation against SUROPERATIONscheme, which is also matched on SC_CODE, so
            ' the percentage is applied to the scheme-specific surgery rate rather than the
            ' general one.
            sql = sql & "            DECODE ( "
            sql = sql & "            NVL (B.SRN_PER, 0), "
            sql = sql & "            0, 0, "
            sql = sql & "            ( ( (SELECT NVL (SUROPERATIONscheme.SRN_AMOUNT, 0) "
            sql = sql & "                   FROM SUROPERATIONscheme "
            sql = sql & "                  WHERE     SUROPERATIONscheme.SR_CODE = B.SR_CODE "
            sql = sql & "                        AND SUROPERATIONscheme.RC_CODE = B.RC_CODE "
            sql = sql & "                        AND SUROPERATIONscheme.SRC_MHCODE = B.SRC_MHCODE "
            sql = sql & "                        and SUROPERATIONSCHEME.SC_CODE=B.SC_CODE "
            sql = sql & "                        ) "
            sql = sql & "               * B.SRN_PER) "
            sql = sql & "             / 100)) "
            sql = sql & "            AS PercentSchemeAmount "
            sql = sql & "    FROM  SURANESTHscheme B "
            sql = sql & "   WHERE  B.SR_CODE = ? "
            sql = sql & "         AND B.RC_CODE = ? "
            sql = sql & "         and B.SC_CODE=? "
            sql = sql & "and B.AN_CODE=? "

            cmd.CommandText = sql
            ' OleDb binds ? markers by position, not by name, so values must follow the WHERE
            ' clause order: surgery, room, scheme, anaesthesia. That differs from the parameter
            ' order of the signature, where AnCode comes before ScCode. A Nothing argument makes
            ' Trim throw, which ends in the Catch.
            cmd.Parameters.AddWithValue("?", SurCode.Trim)
            cmd.Parameters.AddWithValue("?", RcCode.Trim)
            cmd.Parameters.AddWithValue("?", ScCode.Trim)
            cmd.Parameters.AddWithValue("?", AnCode.Trim)


            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using

            oDb.Close()
            Return dt
        Catch ex As Exception
            ' Callers get Nothing on failure, not an empty table, so they must test for Nothing
            ' before reading Rows.
            ObjAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both paths, so the command and connection are released even after an
            ' exception.
            cmd.Dispose()
            oDb.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Replaces the stored total of each room category and assessment pair in ASSESSMENT_RCSUMMARY
    ''' with the recalculated amount from the list. Every pair goes through a delete followed by an
    ''' insert, all in one transaction, so either every row is replaced or none are.
    ''' </summary>
    Public Function SaveRecalculateWithAllRooms(ByVal ListDto As List(Of AssessmentRecalculateReferenceDto)) As Boolean
        Dim ObjAppset As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim Trans As OleDb.OleDbTransaction
        Dim oDb As New OleDb.OleDbConnection
        Dim sql As String = ""

        ' The connection is opened and the transaction begun outside the Try. A failure here
        ' reaches the caller as an exception instead of a False result, and no Rollback is
        ' attempted.
        oDb.ConnectionString = ObjAppset.GetConnectionString()
        oDb.Open()
        cmd.Connection = oDb
        Trans = oDb.BeginTransaction()

        cmd.Transaction = Trans
        Try

            ' An empty list commits nothing and still returns True. If the list repeats a pair,
            ' the later item's delete removes the earlier item's insert inside the same
            ' transaction, so the last TotalAmount wins.
            For Each row In ListDto
                Dim currentlist As AssessmentRecalculateReferenceDto = row
                ' Deleting first makes the insert behave as an overwrite and keeps at most one
                ' summary row per room and assessment from this method.
                sql = " DELETE FROM ASSESSMENT_RCSUMMARY "
                sql = sql + "      WHERE ASSESSMENT_RCSUMMARY.RC_CODE = ? "
                sql = sql + "            AND ASSESSMENT_RCSUMMARY.PAN_CODE = ? "

                cmd.CommandText = sql
                ' The command is reused for every statement. Without clearing, earlier values
                ' would remain and the positional binding would shift onto the wrong markers.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(currentlist.AssessmentRoomCode, ""))
                ' AssessmentCode is sent as a string, as GetSavedAllRomCategoryWiseRateDetails
                ' does with PanCode.
                cmd.Parameters.AddWithValue("?", CStr(currentlist.AssessmentCode))
                cmd.ExecuteNonQuery()

                sql = " INSERT INTO ASSESSMENT_RCSUMMARY (RC_CODE, PAN_CODE, ARN_TOTALAMT) "
                sql = sql + "     VALUES (?, ?, ?) "


                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(currentlist.AssessmentRoomCode, ""))
                cmd.Parameters.AddWithValue("?", CStr(currentlist.AssessmentCode))
                cmd.Parameters.AddWithValue("?", currentlist.TotalAmount)
                cmd.ExecuteNonQuery()
            Next
            Trans.Commit()
            oDb.Close()

            Return True

        Catch ex As Exception
            ' Undoes every delete and insert already made for earlier list items, so a failure
            ' halfway through leaves the old totals in place.
            Trans.Rollback()
            ObjAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            cmd.Dispose()
            oDb.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads back the totals written by SaveRecalculateWithAllRooms for one assessment, each with
    ''' its room category description. The join is an inner join, so a summary row whose RC_CODE has
    ''' no ROOMCATEGORY entry is left out.
    ''' </summary>
    Public Function GetSavedAllRomCategoryWiseRateDetails(ByVal PanCode As Long) As DataTable
        Dim ObjAppset As New AppSettings
        Dim oDb As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""

        Try
            oDb.ConnectionString = ObjAppset.GetConnectionString()
            oDb.Open()

            cmd.Connection = oDb
            sql = " SELECT ASSESSMENT_RCSUMMARY.ARN_TOTALAMT, ROOMCATEGORY.RCC_DESC "
            sql = sql + "  FROM ASSESSMENT_RCSUMMARY, roomcategory "
            sql = sql + " WHERE ASSESSMENT_RCSUMMARY.RC_CODE = ROOMCATEGORY.RC_CODE "
            sql = sql & " and PAN_CODE=?"

            cmd.CommandText = sql
            ' The Long code is bound as its string form, for example 1042 becomes "1042", matching
            ' how it is written in SaveRecalculateWithAllRooms.
            cmd.Parameters.AddWithValue("?", CStr(PanCode))


            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using

            oDb.Close()
            Return dt
        Catch ex As Exception
            ObjAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oDb.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' This Function is for pulling Patient type
    ''' </summary>
    ''' <param name="sfilter"></param>
    ''' <returns>Datatable</returns>
    ''' <remarks></remarks>
    Public Function LoadPatientype(Optional ByVal sfilter As String = "") As DataTable
        ' Only patient types with PTC_STATUS 'Y' are listed, ordered by description.
        Dim ObjAppset As New AppSettings
        Dim oDb As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""

        Try
            oDb.ConnectionString = ObjAppset.GetConnectionString()
            oDb.Open()

            cmd.Connection = oDb
            sql = " select PT_CODE,PTC_DESC from PATTYPE where PTC_STATUS='Y' "

            ' A non-empty filter becomes a case-insensitive substring match: "gen" is uppercased
            ' to "GEN" and compared as '%GEN%' against the uppercased description. A Nothing
            ' filter makes Length throw, and the method returns Nothing.
            If sfilter.Length > 0 Then
                ' The wildcards are concatenated in SQL around the bound value, so the filter text
                ' is never spliced into the statement. Any % or _ the user types still acts as a
                ' wildcard.
                sql = sql & " and upper( PTC_DESC) like '%' || ? || '%' order by  PTC_DESC"
                cmd.Parameters.AddWithValue("?", sfilter.ToUpper)
            Else
                sql = sql + " order by  PTC_DESC "
            End If


            cmd.CommandText = sql


            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using

            oDb.Close()
            Return dt
        Catch ex As Exception
            ObjAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The connection may already be closed by the success path. Closing it again does
            ' nothing, and the call also covers the exception path before Dispose.
            oDb.Close()
            cmd.Dispose()
            oDb.Dispose()
            ' Only clears the local reference; AppSettings is not disposed here.
            ObjAppset = Nothing
        End Try
    End Function
    ''' <summary>
    ''' This function is for pulling room category
    ''' </summary>
    ''' <param name="sfilter"></param>
    ''' <returns>Datatable</returns>
    ''' <remarks></remarks>
    Public Function LoadRoomCat(Optional ByVal sfilter As String = "") As DataTable
        ' Same pattern as LoadPatientype, applied to room categories with RCC_STATUS 'Y'.
        Dim ObjAppset As New AppSettings
        Dim oDb As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""

        Try
            oDb.ConnectionString = ObjAppset.GetConnectionString()
            oDb.Open()

            cmd.Connection = oDb
            sql = " select RC_CODE,RCC_DESC from ROOMCATEGORY where RCC_STATUS='Y' "

            ' Substring match on the uppercased description, so "del" finds every active category
            ' whose description contains "DEL".
            If sfilter.Length > 0 Then
                sql = sql & " and upper( RCC_DESC) like '%' || ? || '%' order by  RCC_DESC"
                cmd.Parameters.AddWithValue("?", sfilter.ToUpper)
            Else
                sql = sql + " order by  RCC_DESC "
            End If


            cmd.CommandText = sql


            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using

            oDb.Close()
            Return dt
        Catch ex As Exception
            ObjAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDb.Close()
            cmd.Dispose()
            oDb.Dispose()
            ObjAppset = Nothing
        End Try
    End Function
    ''' <summary>
    ''' This function is for pulling Hospital
    ''' </summary>
    ''' <param name="sfilter"></param>
    ''' <returns>Datatable</returns>
    ''' <remarks></remarks>
    Public Function LoadHospital(Optional ByVal sfilter As String = "") As DataTable
        ' Unlike the two loaders above, hospitals are not filtered on any status column.
        Dim ObjAppset As New AppSettings
        Dim oDb As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""

        Try
            oDb.ConnectionString = ObjAppset.GetConnectionString()
            oDb.Open()

            cmd.Connection = oDb
            sql = " select MH_CODE,MHC_DESC from multihospital  "

            ' A prefix match rather than a substring match: "ci" is compared as 'CI%', so only
            ' descriptions that start with the text are returned.
            If sfilter.Length > 0 Then
                sql = sql & " where upper( MHC_DESC) like ? || '%' order by  MHC_DESC"
                cmd.Parameters.AddWithValue("?", sfilter.ToUpper)
            Else
                sql = sql + " order by  MHC_DESC "
            End If


            cmd.CommandText = sql


            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using

            oDb.Close()
            Return dt
        Catch ex As Exception
            ObjAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDb.Close()
            cmd.Dispose()
            oDb.Dispose()
            ObjAppset = Nothing
        End Try
    End Function
    ''' <summary>
    ''' This function is for saving Mapping parameters
    ''' </summary>
    ''' <param name="PAssessmentmappingDTO"></param>
    ''' <returns> True or false if successfully saved or not</returns>
    ''' <remarks></remarks>
    Public Function InsertMapping(ByVal PAssessmentmappingDTO As MappingDTO) As Boolean
        ' Rewrites the room category mapping of one patient type: every mapping row for the header
        ' PT_CODE is deleted, then each ItemList entry is inserted, within one transaction.
        Dim ObjAppset As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim Trans As OleDb.OleDbTransaction
        Dim oDb As New OleDb.OleDbConnection
        Dim status As Integer = 0
        Dim sql As String = ""

        oDb.ConnectionString = ObjAppset.GetConnectionString()
        oDb.Open()
        cmd.Connection = oDb
        Trans = oDb.BeginTransaction()

        cmd.Transaction = Trans
        Try
            sql = ""
            With PAssessmentmappingDTO


                ' Only rows for the header's PT_CODE are cleared. Items are inserted with their
                ' own PT_CODE, so an item carrying a different code is added without its old rows
                ' being removed.
                sql = "Delete from  PATTYPE_ROOMCATGMAPPING where PT_CODE=?"

                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(.PT_CODE, ""))
                cmd.ExecuteNonQuery()

                ' An empty ItemList leaves the patient type with no mappings after the commit.
                For Each dto In PAssessmentmappingDTO.ItemList
                    Dim StoreDto As PatientRoomcatMappingDto = dto
                    sql = "insert into  PATTYPE_ROOMCATGMAPPING(PT_CODE,RC_CODE,US_CODE,ED_DATE,MH_CODE) values("
                    sql = sql & "?, "
                    sql = sql & "?, "
                    sql = sql & "?, "
                    ' ED_DATE takes the database server's sysdate, not the clock of the web
                    ' server.
                    sql = sql & "sysdate, "
                    sql = sql & "?) "
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", If(StoreDto.PT_CODE, ""))
                    cmd.Parameters.AddWithValue("?", If(StoreDto.RC_CODE, ""))
                    cmd.Parameters.AddWithValue("?", If(StoreDto.US_CODE, ""))
                    cmd.Parameters.AddWithValue("?", If(StoreDto.MH_CODE, ""))
                    cmd.ExecuteNonQuery()
                Next

            End With
            Trans.Commit()
            oDb.Close()

            Return True
        Catch ex As Exception

            ' Unlike SaveRecalculateWithAllRooms, no Rollback is called. The transaction is left
            ' uncommitted when Finally disposes the connection, and the caller only sees False.
            ObjAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            oDb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This function is for pulling Mapping parameters
    ''' </summary>
    ''' <param name="patcode"></param>
    ''' <param name="mhcode"></param>
    ''' <returns>Datatable</returns>
    ''' <remarks></remarks>
    Public Function LoadPatMapping(Optional ByVal patcode As String = "", Optional ByVal mhcode As String = "") As DataTable
        ' Returns the room categories mapped to one patient type in one hospital, with the
        ' descriptions of all three looked up through inner joins. Any mapping whose patient type,
        ' room category or hospital code is missing from its master table is left out.
        Dim ObjAppset As New AppSettings
        Dim oDb As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""

        Try
            oDb.ConnectionString = ObjAppset.GetConnectionString()
            oDb.Open()

            cmd.Connection = oDb

            sql = " select PATTYPE.PT_CODE,PATTYPE.PTC_DESC,  "
            sql = sql + "ROOMCATEGORY.RC_CODE,ROOMCATEGORY.RCC_DESC, "
            sql = sql + "multihospital.MH_CODE,multihospital.MHC_DESC "
            sql = sql + "from PATTYPE_ROOMCATGMAPPING,PATTYPE,ROOMCATEGORY,multihospital "
            sql = sql + "    where PATTYPE_ROOMCATGMAPPING.PT_CODE=PATTYPE.PT_CODE "
            sql = sql + "    and  PATTYPE_ROOMCATGMAPPING.MH_CODE=multihospital.MH_CODE "
            sql = sql + "     and PATTYPE_ROOMCATGMAPPING.RC_CODE=ROOMCATEGORY.RC_CODE "
            ' Both conditions are always applied, even when the optional arguments are left at
            ' their defaults.
            sql = sql & "     AND PATTYPE_ROOMCATGMAPPING.MH_CODE  =? "
            sql = sql & "    and PATTYPE_ROOMCATGMAPPING.PT_CODE=? "

            cmd.CommandText = sql
            ' Bound in SQL order, hospital first and patient type second, which is the reverse of
            ' the parameter order.
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.Parameters.AddWithValue("?", If(patcode, ""))


            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using

            oDb.Close()
            Return dt
        Catch ex As Exception
            ObjAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDb.Close()
            cmd.Dispose()
            oDb.Dispose()
            ObjAppset = Nothing
        End Try
    End Function

    Public Function GetOPDiagnosis(ByVal PtNo As String, ByVal DoCode As String) As DataTable
        Dim ObjAppset As New AppSettings
        Dim oDb As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""
        ' Schema prefix returned by GetClinicalUser. It is concatenated straight into the table
        ' names, so it must already include any separator the database needs before "opdiagnosis".
        Dim clinicalUser As String

        Try

            oDb.ConnectionString = ObjAppset.GetConnectionString()
            oDb.Open()
            cmd.Connection = oDb
            clinicalUser = ObjAppset.GetClinicalUser()

            ''Get Last Vist Slno and Pass it in Below Query for get vist based Opdiagnosis

            Dim ObjTheaterDAL As New TheaterDAL
            Dim dtVisitKey As New DataTable
            ' Looks up the patient's visit for today's date. Only a visit found for today leads to
            ' a diagnosis query.
            dtVisitKey = ObjTheaterDAL.GetVisitKeyWithDate(PtNo, Date.Now.Date)


            ' With no visit today the method returns an empty table, not Nothing, so callers can
            ' tell "no visit" apart from an error.
            If dtVisitKey.Rows.Count > 0 Then
                ' initcap turns each diagnosis description into capitalised words, for example
                ' "ACUTE FEVER" becomes "Acute Fever".
                sql = " SELECT initcap(ICC_DESC) ICC_DESC  "
                sql = sql + "  FROM " & clinicalUser & "opdiagnosis, icdscodes "
                sql = sql + " WHERE     " & clinicalUser & "opdiagnosis.ICD_CODE = ICDSCODES.IC_CODE "
                sql = sql + "       AND " & clinicalUser & "opdiagnosis.VSC_SLNO = ? "

                ' The doctor code narrows the list to diagnoses that doctor recorded on that
                ' visit.
                sql = sql + "       AND " & clinicalUser & "opdiagnosis.PT_NO = ?  and " & clinicalUser & "opdiagnosis.DO_CODE=?" '5.22- added do code in query
                cmd.CommandText = sql
                ' Only the first visit row's VSC_SLNO is used, even if the lookup returns several
                ' rows for the day.
                cmd.Parameters.AddWithValue("?", dtVisitKey.Rows(0).Item("VSC_SLNO").ToString())
                cmd.Parameters.AddWithValue("?", PtNo.Trim)
                cmd.Parameters.AddWithValue("?", DoCode.Trim)

                Using sdr As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(sdr)
                End Using
            End If

            oDb.Close()
            Return dt
        Catch ex As Exception
            ObjAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oDb.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the ICD descriptions recorded in IPDIAGNOSIS by one doctor for one inpatient visit. It
    ''' uses the same schema prefix and initcap formatting as GetOPDiagnosis, but needs no visit
    ''' lookup.
    ''' </summary>
    Public Function GetIPDiagnosis(ByVal IpNo As String, ByVal DoCode As String) As DataTable
        Dim ObjAppset As New AppSettings
        Dim oDb As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim clinicalUser As String

        Try
            oDb.ConnectionString = ObjAppset.GetConnectionString()
            oDb.Open()
            cmd.Connection = oDb
            clinicalUser = ObjAppset.GetClinicalUser()

            sql = " SELECT initcap(ICC_DESC) ICC_DESC  "
            sql = sql + "  FROM " & clinicalUser & "IPDIAGNOSIS, icdscodes "
            sql = sql + " WHERE     " & clinicalUser & "IPDIAGNOSIS.ICD_CODE = ICDSCODES.IC_CODE "

            sql = sql + "       AND " & clinicalUser & "IPDIAGNOSIS.VSC_SLNO = ? "
            sql = sql + "       AND " & clinicalUser & "IPDIAGNOSIS.DO_CODE = ? "

            cmd.CommandText = sql
            ' The IpNo argument is matched against the VSC_SLNO column. No patient number is
            ' compared, so the visit serial alone identifies the stay.
            cmd.Parameters.AddWithValue("?", IpNo.Trim)
            cmd.Parameters.AddWithValue("?", DoCode.Trim)


            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using

            oDb.Close()
            Return dt
        Catch ex As Exception
            ' On failure the method returns Nothing, while a visit with no recorded diagnoses
            ' returns an empty table.
            ObjAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oDb.Dispose()
        End Try
    End Function

End Class
