' Reads and writes pharmacy-store purchasing data through positional OleDb commands: vendor
' evaluation rows and their master remarks, purchase-order numbers, indent lines awaiting
' second-level PO authorization, today's order-preparation counts, and a medicine lookup. Most
' methods open the shared class fields _sqlCon and _OleDbCommand and dispose both in their Finally
' block, while GetIndentForPORequestAuthorization, SavePORequestAuthorization and
' GetMedicinebyname build their own local connection, command and AppSettings. Save methods wrap
' their whole batch in one transaction, so rows are either all committed or all rolled back. Every
' method catches its own exceptions, logs them through SaveTextToFile and returns a failure value
' instead of rethrowing.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Looks up purchase-order numbers in pordmast for one POC_SLNO and returns them as a single
    ''' string; the return type is undeclared, so callers receive an Object holding either that
    ''' string or Nothing.
    ''' </summary>
    Public Function getPoNoFromPuCSlnoList(ByVal pucslno As String)
        Dim query As String = ""
        Dim _poNos As String = ""
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            query = "select po_no  from pordmast where pordmast.POC_SLNO =?"
            _OleDbCommand.CommandText = query
            _OleDbCommand.Parameters.Clear()
            ' OleDb binds parameters by position, not by name, so this one value fills the single
            ' ? in the query; a Nothing argument is sent as an empty string and so matches rows
            ' with an empty POC_SLNO rather than none.
            _OleDbCommand.Parameters.AddWithValue("POC_SLNO", If(pucslno, ""))
            Using dtrReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                If dtrReader.HasRows = True Then
                    While dtrReader.Read
                        ' Values are appended with no separator, so two matching rows with "P1"
                        ' and "P2" give "P1P2"; a caller cannot split the result back into
                        ' separate numbers.
                        _poNos &= dtrReader.GetString(0)
                    End While
                End If
            End Using
            ' When no row matches, the loop never runs and the empty string is returned, which
            ' lets callers tell "no orders" apart from the Nothing returned on an error.
            Return _poNos
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            ' Clearing and disposing here runs on both the success and error paths, so the shared
            ' command and connection are released whatever the outcome.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Inserts one VENDOR_EVAL row per item inside a single transaction and returns True only when
    ''' every insert succeeded and the commit went through; any failure rolls back the whole batch
    ''' and returns False.
    ''' </summary>
    Public Function saveVenderEavlDetData(ByVal _venListDet As Generic.List(Of venerEvalDet)) As Boolean
        Dim trans As OleDb.OleDbTransaction
        Dim query As String = ""
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The transaction must be attached to the command before any ExecuteNonQuery, because
            ' OleDb requires commands on a connection with an open transaction to carry that
            ' transaction.
            trans = _sqlCon.BeginTransaction
            _OleDbCommand.Transaction = trans
            For Each det As venerEvalDet In _venListDet
                ' Numeric columns (VEN_SLNO, VEC_PRICE, VEC_PORDUCT, VEC_FLEXIBLITY, VEC_SERVICE)
                ' are written straight into the text, dates are formatted as dd/MM/yyyy and
                ' rebuilt with to_date, and the eleven text columns go through ? placeholders
                ' filled below.
                query &= "INSERT " & _
                "INTO VENDOR_EVAL " & _
                "  ( " & _
                "    VEN_SLNO, " & _
                "    VEC_REFNO, " & _
                "    VED_REFDATE, " & _
                "    VEC_SU_CODE, " & _
                "    VEC_SUPPCODE, " & _
                "    VEC_BILLNO, " & _
                "    VEC_POREF, " & _
                "    VEN_PLACEMENT, " & _
                "    VEC_PRICE, " & _
                "    VEC_PORDUCT, " & _
                "    VEC_FLEXIBLITY, " & _
                "    VED_TDATE, " & _
                "    VED_FDATE, " & _
                "    ST_CODE, " & _
                "    SLNO, " & _
                "    US_CODE, " & _
                "    VEC_CRPERIOD, " & _
                "    VEC_SERVICE, " & _
                "    VED_DELIVERYDATE, " & _
                "    VEC_MHCODE " & _
                "  ) " & _
                "  VALUES " & _
                "  ( " & det.VEN_SLNO & "," & _
                "     ?   , " & _
                "    to_date('" & _genFun.GetDateString(det.VED_REFDATE, "dd/MM/yyyy") & "','dd/MM/yyyy'), " & _
                "    ?, " & _
                "    ?, " & _
                "    ?, " & _
                "    ?, " & _
                "    ?, " & _
                "    " & det.VEC_PRICE & ", " & _
                "    " & det.VEC_PORDUCT & ", " & _
                "    " & det.VEC_FLEXIBLITY & ", " & _
                "    to_date('" & _genFun.GetDateString(det.VED_TDATE, "dd/MM/yyyy") & "','dd/MM/yyyy'), " & _
                "    to_date('" & _genFun.GetDateString(det.VED_FDATE, "dd/MM/yyyy") & "','dd/MM/yyyy'), " & _
                "    ?, " & _
                "    ?, " & _
                "    ?, " & _
                "    ?, " & _
                "    " & det.VEC_SERVICE & ", " & _
                "    to_date('" & _genFun.GetDateString(det.VED_DELIVERYDATE, "dd/MM/yyyy") & "','dd/MM/yyyy'), " & _
                "    ? " & _
                "  )"
                ' The eleven AddWithValue calls must stay in the same order as the ? marks above
                ' (VEC_REFNO first, VEC_MHCODE last); reordering them would put values in the
                ' wrong columns because OleDb ignores the names.
                _OleDbCommand.CommandText = query
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("VEC_REFNO", If(det.VEC_REFNO, ""))
                _OleDbCommand.Parameters.AddWithValue("VEC_SU_CODE", If(det.VEC_SU_CODE, ""))
                _OleDbCommand.Parameters.AddWithValue("VEC_SUPPCODE", If(det.VEC_SUPPCODE, ""))
                _OleDbCommand.Parameters.AddWithValue("VEC_BILLNO", If(det.VEC_BILLNO, ""))
                _OleDbCommand.Parameters.AddWithValue("VEC_POREF", If(det.VEC_POREF, ""))
                _OleDbCommand.Parameters.AddWithValue("VEN_PLACEMENT", If(det.VEN_PLACEMENT, ""))
                _OleDbCommand.Parameters.AddWithValue("ST_CODE", If(det.ST_CODE, ""))
                _OleDbCommand.Parameters.AddWithValue("SLNO", If(det.SLNO, ""))
                _OleDbCommand.Parameters.AddWithValue("US_CODE", If(det.US_CODE, ""))
                _OleDbCommand.Parameters.AddWithValue("VEC_CRPERIOD", If(det.VEC_CRPERIOD, ""))
                _OleDbCommand.Parameters.AddWithValue("VEC_MHCODE", If(det.VEC_MHCODE, ""))
                _OleDbCommand.ExecuteNonQuery()
                ' The statement is built with &=, so resetting it here keeps the next item from
                ' being appended to this item's INSERT and run as one combined command.
                query = ""
            Next
            ' With an empty list the loop is skipped and an empty transaction is committed, so the
            ' method returns True without writing anything.
            trans.Commit()
            Return True
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' trans is still Nothing if the failure happened before BeginTransaction, for example
            ' when Open throws, so the check avoids calling Rollback on no transaction.
            If trans IsNot Nothing Then trans.Rollback()
            Return False

        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Writes one VENDOR_EVALMAST row per item, pairing the item's VEN_SLNO with its VEC_Remarks,
    ''' all in one transaction; returns 1 after commit and 0 after rollback rather than a row count.
    ''' </summary>
    Public Function saveVenderEavlMastData(ByVal _venListMast As Generic.List(Of venerEvalMast)) As Int32
        Dim trans As OleDb.OleDbTransaction
        Dim query As String = ""
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            trans = _sqlCon.BeginTransaction
            _OleDbCommand.Transaction = trans
            For Each det As venerEvalMast In _venListMast
                query = "INSERT INTO VENDOR_EVALMAST (VEN_SLNO, REMARKS) VALUES(" & det.VEN_SLNO & _
                   ",?)"
                _OleDbCommand.CommandText = query
                _OleDbCommand.Parameters.Clear()
                ' Remarks are the only bound value; a Nothing remark is stored as an empty string.
                _OleDbCommand.Parameters.AddWithValue("REMARKS", If(det.VEC_Remarks, ""))
                _OleDbCommand.ExecuteNonQuery()
            Next
            trans.Commit()
            Return 1
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If trans IsNot Nothing Then trans.Rollback()
            Return 0

        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Returns the highest VEN_SLNO currently in VENDOR_EVAL, not a new number; any increment is
    ''' left to the caller.
    ''' </summary>
    Public Function getVENSno() As Int32
        Dim query As String = ""
        Dim outp As Int32 = 0
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' nvl turns the NULL that max gives on an empty table into 0, so an empty table yields
            ' 0 and a table whose largest VEN_SLNO is 41 yields 41.
            query = "select nvl ( max ( VEN_SLNO ) , 0 ) from VENDOR_EVAL  "
            _OleDbCommand.CommandText = query
            Dim rowCount As Object
            rowCount = _OleDbCommand.ExecuteScalar
            ' ExecuteScalar returns an Object, which is converted to text before Int32.Parse reads
            ' it; a maximum above Int32.MaxValue would throw here and fall into the catch.
            outp = Int32.Parse(rowCount)
            Return outp
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' An error also yields 0, the same value as an empty table, so a caller cannot tell
            ' the two cases apart from the result alone.
            Return 0

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns VENDOR_EVAL rows whose evaluation period falls inside the given dates, each with its
    ''' supplier name, as a DataTable; the return type is undeclared, so callers receive an Object
    ''' that is Nothing on error.
    ''' </summary>
    Public Function GetSupplyerEvaluationDetails(ByVal fDate As Date, ByVal tDate As Date)
        Dim query As String = ""
        Dim dtbl As DataTable = New DataTable()
        Dim outp As Int32 = 0
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            query = "select VEN_SLNO,VEC_REFNO, VED_REFDATE, VEC_SU_CODE, VEC_SUPPCODE,VEC_BILLNO,VEC_POREF,VEN_PLACEMENT, "
            query &= " VEC_PRICE, VEC_PORDUCT, VEC_FLEXIBLITY, VEC_CRPERIOD, VEC_SERVICE, ST_CODE, VED_FDATE, "
            query &= " VED_TDATE, SLNO, US_CODE, VED_DELIVERYDATE, VENDOR_EVAL.vec_mhcode,(select supplier.SUC_NAME from supplier"
            query &= " where supplier.su_code=VEC_SU_CODE ) Supplyer_Name "
            ' The from-date is widened to 00:00:00 and the to-date to 23:59:59, so a row whose
            ' period starts on fDate and ends on tDate, at any time of day, is included; rows with
            ' VEC_BILLNO equal to '-' or NULL are left out, because a NULL never satisfies the <>
            ' test in SQL.
            query &= " from VENDOR_EVAL where  VED_FDATE >= TO_DATE ('" & _genFun.GetDateString(fDate, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') and VED_TDATE <= TO_DATE ('" & _genFun.GetDateString(tDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') AND vec_billno <> '-' order by VEN_SLNO "
            _OleDbCommand.CommandText = query
            Dim dtrReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
            Using dtrReader
                ' Load reads every row and builds the columns from the reader's schema, so the
                ' table's columns follow the select list, including the Supplyer_Name alias.
                dtbl.Load(dtrReader)
            End Using
            Return dtbl
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists indent detail lines for one store that are not cancelled, already have a quotation
    ''' number (QU_NO), and still have INC_MARK_LV2 equal to 'N'; these are the lines
    ''' SavePORequestAuthorization later marks.
    ''' </summary>
    Public Function GetIndentForPORequestAuthorization(ByVal StoreCode As String) As DataTable

        Dim _dt As New DataTable()
        ' This local AppSettings hides the class field of the same name, so this method reads its
        ' connection string and logs through its own instance, and it opens its own connection and
        ' command instead of the shared ones.
        Dim _appSetting As New AppSettings()
        Dim sqlCmd As New OleDb.OleDbCommand
        Dim sqlCon As New OleDb.OleDbConnection
        Dim query As String = ""
        Try
            sqlCon.ConnectionString = _appSetting.GetConnectionString
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            query = " SELECT INDENTDETL.INC_SLNO,         INDENTMAST.IN_NO, "
            query &= "         INDENTMAST.IND_DATE,         INDENTMAST.OU_CODE, "
            query &= "         INDENTDETL.IT_CODE,         NVL (INDENTDETL.INC_MARK, 'N') inc_mark, "
            query &= "         INN_QTY,         INDENTDETL.DA_CODE, "
            query &= "         0 CONS,         indentdetl.su_code, "
            query &= "         indentdetl.inc_slno,         INN_RATE, "
            query &= "         INC_MARK_LV2,         DA_CODE_LV2,      ITN_SLNO, "
            query &= "         (SELECT SUPPLIER.SUC_NAME  FROM SUPPLIER WHERE SUPPLIER.SU_CODE = INDENTDETL.SU_CODE) SUC_NAME, "
            query &= "         (SELECT OUTLET.OUC_DESC FROM OUTLET WHERE OUTLET.OU_CODE = INDENTMAST.OU_CODE) OUC_DESC, "
            query &= "         (SELECT MEDDESC.ITC_DESC FROM MEDDESC WHERE MEDDESC.IT_CODE = INDENTDETL.IT_CODE)ITC_DESC "
            query &= "    FROM INDENTMAST, INDENTDETL "
            query &= "   WHERE     INDENTDETL.INC_SLNO = INDENTMAST.INC_SLNO "
            ' A NULL INC_CANCEL counts as not cancelled, but a NULL INC_MARK_LV2 is excluded
            ' because only the exact value 'N' passes the next test.
            query &= "         AND NVL (INDENTMAST.INC_CANCEL, 'N') = 'N' "
            query &= "         AND INDENTDETL.QU_NO IS NOT NULL   AND INC_MARK_LV2 = 'N' "
            ' Results are ordered by indent serial and then item code, so all items of one indent
            ' come out together.
            query &= "         AND INDENTMAST.ST_CODE = ? ORDER BY INDENTDETL.INC_SLNO, INDENTDETL.IT_CODE ASC "

            sqlCmd.CommandText = query
            sqlCmd.Parameters.AddWithValue("ST_CODE", If(StoreCode, ""))
            Using dtrReader As OleDb.OleDbDataReader = sqlCmd.ExecuteReader
                _dt.Load(dtrReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Marks each given indent line as authorized at the second level and flags the matching
    ''' orderprep row, both updates for every item sharing one transaction; returns True or False as
    ''' an undeclared Object.
    ''' </summary>
    Public Function SavePORequestAuthorization(ByVal _PORequestAuthorizationList As Generic.List(Of PORequestAuthorizationDto))
        Dim _appSetting As New AppSettings()
        Dim sqlCmd As New OleDb.OleDbCommand
        Dim sqlCon As New OleDb.OleDbConnection
        Dim TRANS As OleDb.OleDbTransaction
        Dim query As String = ""
        Dim Outp As Integer = 0
        Try
            sqlCon.ConnectionString = _appSetting.GetConnectionString
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            TRANS = sqlCon.BeginTransaction
            sqlCmd.Transaction = TRANS
            For Each item_ As PORequestAuthorizationDto In _PORequestAuthorizationList
                With item_
                    ' Sets INC_MARK_LV2 to 'Y' and records DA_CODE_LV2 for the line keyed by
                    ' INC_SLNO, IT_CODE and ITN_SLNO; once committed, that line no longer passes
                    ' the INC_MARK_LV2 = 'N' filter in GetIndentForPORequestAuthorization.
                    query = " UPDATE  INDENTDETL    " _
                        & "SET  INC_MARK_LV2  = 'Y', " _
                        & " DA_CODE_LV2  = ? " _
                        & " WHERE      INC_SLNO  =  ?" _
                        & "       AND  IT_CODE  =  ? " _
                        & "   AND  ITN_SLNO  =  ? "
                    sqlCmd.CommandText = query
                    sqlCmd.Parameters.Clear()
                    ' Parameter order here is DA_CODE_LV2, INC_SLNO, IT_CODE, ITN_SLNO, matching
                    ' this statement's ? marks.
                    sqlCmd.Parameters.AddWithValue("DA_CODE_LV2", If(.DA_CODE_LV2, ""))
                    sqlCmd.Parameters.AddWithValue("INC_SLNO", If(.INC_SLNO, ""))
                    sqlCmd.Parameters.AddWithValue("IT_CODE", If(.IT_CODE, ""))
                    sqlCmd.Parameters.AddWithValue("ITN_SLNO", If(.ITN_SLNO, ""))
                    sqlCmd.ExecuteNonQuery()

                    ' An update that matches no orderprep row does not raise an error, so items
                    ' with no order-preparation row still succeed.
                    query = " UPDATE orderprep   " _
                     & "SET INC_POAUTHMARK = 'Y'  " _
                     & "WHERE INC_SLNO = ?" _
                     & " AND itn_slno = ?" _
                     & " AND it_code = ? "
                    sqlCmd.CommandText = query
                    sqlCmd.Parameters.Clear()
                    ' This statement lists ITN_SLNO before IT_CODE, so the parameters are added in
                    ' that order; copying the order from the first update would swap the two
                    ' values.
                    sqlCmd.Parameters.AddWithValue("INC_SLNO", If(.INC_SLNO, ""))
                    sqlCmd.Parameters.AddWithValue("ITN_SLNO", If(.ITN_SLNO, ""))
                    sqlCmd.Parameters.AddWithValue("IT_CODE", If(.IT_CODE, ""))
                    sqlCmd.ExecuteNonQuery()
                End With
            Next
            ' The commit covers both updates for every item, so a failure on any item leaves
            ' neither table changed.
            TRANS.Commit()
            sqlCon.Close()
            Return True
        Catch ex As Exception
            ' Rollback runs before logging here, so the transaction is undone even if building the
            ' log message throws.
            If TRANS IsNot Nothing Then TRANS.Rollback()
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Counts orderprep rows dated today for one item, store and supplier and returns the count as
    ''' a string, or Nothing on error.
    ''' </summary>
    Public Function GetTodaysQuotationPrepataionAgainstSupplier(ByVal ItCode As String, ByVal StCode As String, ByVal SuCode As String) As String


        Dim _query As String = ""
        Dim _dt As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            _query = " SELECT COUNT (*) "
            _query &= "  FROM orderprep "
            ' Both bounds come from SYSDATE, so "today" is the database server's calendar day,
            ' from its first to its last second.
            _query &= " WHERE     OR_DATE BETWEEN TO_DATE(TO_CHAR(SYSDATE,'DD/MM/YYYY')||'00:00:00','dd/MM/yyyy hh24:mi:ss') AND TO_DATE(TO_CHAR(SYSDATE,'DD/MM/YYYY')||'23:59:59','dd/MM/yyyy hh24:mi:ss') "
            _query &= "       AND it_code = ? "
            _query &= "       AND st_code = ? "
            _query &= "       AND su_code = ?          "

            _OleDbCommand.CommandText = _query
            _OleDbCommand.Parameters.Clear()
            ' Each argument is trimmed before binding, so trailing spaces do not affect the match;
            ' a Nothing argument makes Trim throw and the method returns Nothing.
            _OleDbCommand.Parameters.AddWithValue("it_code", ItCode.Trim())
            _OleDbCommand.Parameters.AddWithValue("st_code", StCode.Trim())
            _OleDbCommand.Parameters.AddWithValue("su_code", SuCode.Trim())
            ' COUNT(*) always gives one row, so the result is a number string such as "0" when
            ' nothing matches.
            Dim OrCount As String = CStr(_OleDbCommand.ExecuteScalar())

            Return OrCount
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Searches active, stockable medicines held by the current store and returns at most 50 rows,
    ''' ordered by description, with tax, category, unit, manufacturer and on-hand quantity.
    ''' </summary>
    Public Function GetMedicinebyname(Optional ByVal itemcode As String = "") As DataTable
        Dim _dbCmd As New OleDb.OleDbCommand
        Dim _dbCon As New OleDb.OleDbConnection
        Dim _appSetting As New AppSettings()
        Dim _query As String = ""
        Dim _dt As New DataTable()
        Dim Store As String = ""
        Try
            ' The store code comes from the web session rather than a parameter; if the session
            ' holds no value, Store is Nothing and the later Trim throws, so the method logs and
            ' returns Nothing.
            Store = System.Web.HttpContext.Current.Session("StoreCounter")
            _dbCon.ConnectionString = _appSetting.GetConnectionString
            _dbCon.Open()
            _dbCmd.Connection = _dbCon

            _query = "  SELECT MEDDESC.ITC_DESC, "
            _query &= "         MEDDESC.IT_CODE, "
            _query &= "         MEDDESC.ITC_ALIAS, "
            _query &= "        nvl(MEDDESC.ITN_LPRATE,0) ITN_LPRATE, "
            _query &= "         MEDDESC.TX_CODE, "
            _query &= "         MEDDESC.ITN_STRIP, "
            _query &= "         MEDDESC.ITN_PACK, "
            _query &= "         MEDDESC.ITC_SALTAX, "
            _query &= "         MEDDESC.ITN_MRPACK, "
            _query &= "        nvl(MEDDESC.ITN_MRP,0) ITN_MRP, "
            _query &= "         TAX.TXC_DESC, "
            _query &= "         TAX.TXN_PURPER, "
            _query &= "         TAX.TXN_SALPER, "
            _query &= "         MEDCATEGORY.MCC_STOCKABLE, "
            _query &= "        nvl(MEDCATEGORY.MCC_BATCHRQD,'N') MCC_BATCHRQD, "
            _query &= "         MEDDESC.ITC_MRPTYPE, "
            _query &= "         MEDDESC.ITC_PURTYPE, "
            _query &= "         MEDDESC.ITC_FRETYPE, "
            _query &= "         MEDCATEGORY.MCC_ALIAS, "
            _query &= "         PSTMEDDETL.ITN_QOH, "
            _query &= "         MEDDESC.MC_CODE, "
            _query &= "         UOM.UNC_ALIAS,  UOM.UNC_DESC,"
            _query &= "                  MEDDESC.UN_CODE, "
            _query &= "       nvl(MEDDESC.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP, "
            _query &= "         ITC_LPTAX, "
            _query &= "         MEDDESC.MF_CODE, "
            _query &= "        initcap( MEDMANUF.MFC_DESC) MFC_DESC "
            _query &= "    FROM MEDDESC, "
            _query &= "         PSTMEDDETL, "
            _query &= "         TAX, "
            _query &= "         MEDCATEGORY, "
            _query &= "         UOM, "
            _query &= "         medmanuf "
            ' TAX, UOM and MEDCATEGORY are inner joins, so an item missing any of them is dropped,
            ' while PSTMEDDETL and MEDMANUF use (+) outer joins, so items with no stock row or
            ' manufacturer still appear with NULL values.
            _query &= "   WHERE     (TAX.TX_CODE = MEDDESC.TX_CODE) "
            _query &= "         AND MEDDESC.UN_CODE = UOM.UN_CODE "
            _query &= "         AND (MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) "
            _query &= "         AND (MEDDESC.IT_CODE = PSTMEDDETL.IT_CODE(+)) "
            _query &= "         AND ( (MEDDESC.ITC_STATUS = 'Y') AND (MEDCATEGORY.MCC_STOCKABLE = 'Y')) "
            _query &= "         and MEDDESC.MF_CODE=MEDMANUF.MF_CODE(+) "
            _query &= "         AND pstmeddetl.st_code(+) = ? "
            ' Each AddWithValue is placed right after the text holding its ?, which keeps the
            ' bound values in the positional order OleDb needs as optional filters are appended.
            _dbCmd.Parameters.AddWithValue("pst_st_code", Store.Trim())

            _query &= "         AND MEDDESC.it_code IN (SELECT medstore.it_code "
            _query &= "                                   FROM medstore "
            _query &= "                                  WHERE medstore.st_code = ?) "
            _dbCmd.Parameters.AddWithValue("medstore_st_code", Store.Trim())

            ' With an empty itemcode and a non-empty store the command carries three parameters;
            ' passing an item code adds a fourth, placed before the store filter to match the ?
            ' order.
            If (itemcode.Trim.Length > 0) Then
                _query &= "   AND MEDDESC.IT_CODE = ? "
                _dbCmd.Parameters.AddWithValue("it_code", itemcode.Trim())
            End If
            If Store <> "" Then
                _query &= "   AND MEDDESC.ST_CODE = ? "
                _dbCmd.Parameters.AddWithValue("st_code", Store.Trim())
            End If
            _query &= " ORDER BY MEDDESC.ITC_DESC ASC"
            ' The ORDER BY runs in the inner query and ROWNUM is applied outside it, so the 50
            ' rows kept are the first 50 by description, not an arbitrary 50 that are then sorted.
            _query = "SELECT * FROM (" & _query & ") WHERE ROWNUM <= 50"

            _dbCmd.CommandText = _query
            Using dtrReader As OleDb.OleDbDataReader = _dbCmd.ExecuteReader
                _dt.Load(dtrReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _dbCmd.Dispose()
            _dbCon.Dispose()
        End Try
    End Function

End Class
