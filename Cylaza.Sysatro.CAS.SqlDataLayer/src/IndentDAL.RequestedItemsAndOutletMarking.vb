' Data-access routines on the IndentDAL partial class that read and write indent requisitions,
' user-to-outlet assignments and the hospital pick list through OLE DB. Each method opens its own
' connection from AppSettings and builds SQL text with positional "?" placeholders, adding the
' matching parameters in the same order the placeholders appear. Each method disposes its command
' and connection in Finally. The CentralHospital flag from the hospital settings decides in every
' method whether queries are further limited to one hospital code. The two write methods wrap
' their statements in one transaction and return a Boolean, while the readers return a DataTable,
' or Nothing after logging an exception.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Utilities.Logging
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection

Partial Public Class IndentDAL

#Region "New Indent Requisition"

    ''' <summary>
    ''' Returns one row per item line of the requisition whose serial is StoreReqSlno, ordered by
    ''' item description. Each row carries the stock on hand at the supplying side (QOH), the
    ''' outlet's own stock (OQOH), the outlet maximum (AQTY) and the quantity still pending on other
    ''' open requisitions (PQTY).
    ''' </summary>
    Public Function GetRequestedItemList(ByVal _storeReqDto As StoreNewRequisitionDto) As DataTable
        Dim mySettings As New AppSettings
        Dim Cmd As New System.Data.OleDb.OleDbCommand
        Dim Con As New System.Data.OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim sQuery As String = ""
        Dim CentralHospital As Boolean
        Try
            Con.ConnectionString = mySettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            ' When the hospital settings mark a central hospital, every stock subquery below gains
            ' an extra hospital-code filter bound to the session's "HoCode" value.
            Dim _hospSett As Core.IndentHospitalSettingsDto = GetHospitalSettings()
            CentralHospital = _hospSett.CentralHospital

            sQuery = "SELECT  "

            ' RowSlno and IndexSlno use the same ordering, so they hold identical 1..n numbers.
            sQuery = sQuery & " ROW_NUMBER() OVER(ORDER BY  MEDDESC.ITC_DESC) as RowSlno,"
            sQuery = sQuery & " ROW_NUMBER() OVER(ORDER BY  MEDDESC.ITC_DESC) as IndexSlno,"
            ' A null or zero strip count is treated as 1, and so is a null or zero pack count. For
            ' example, ITN_PACK 10 with ITN_STRIP 0 gives MEDSTRIPS 1 and BOX 10 * 1 = 10.
            sQuery = sQuery & " DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) MEDSTRIPS,"
            sQuery = sQuery & " (DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)))*"
            sQuery = sQuery & " (DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1))) BOX,"

            sQuery = sQuery & " STRMEDDETL.IT_CODE ItemCode, "
            sQuery = sQuery & " MEDDESC.ITC_DESC MedDesc,"
            sQuery = sQuery & " MEDDESC.ITC_ALIAS MedAlias,"
            sQuery = sQuery & " STRMEDDETL.SRN_QTY ItemQty,"
            sQuery = sQuery & " STRMEDDETL.SRN_SUPQTY SupQty,"
            sQuery = sQuery & " STRMEDDETL.SRC_SLNO SrcSlno,"
            sQuery = sQuery & " STRMEDDETL.SR_NO SrNo,"
            sQuery = sQuery & " STRMEDDETL.SRD_DATE ReqDate,"
            sQuery = sQuery & " nvl(STRMEDDETL.SRC_CANCEL,'N') SrcCancel,"
            sQuery = sQuery & " STRMEDDETL.SRN_ORDER OrderNo,"

            ' The reorder columns are fixed zeros, so callers get the columns without any stored
            ' value.
            sQuery = sQuery & " 0 ReorderLevel,"
            sQuery = sQuery & " 0 ReorderQty,SRN_SALEQTY, "

            ' "P" means the requisition is raised on a pharmacy. QOH is then read from PHAMEDDETL
            ' through the pharmacy named in SRC_PHACODE, and APPROVE is the constant 'N'. Any
            ' other value reads QOH from PSTMEDDETL for the requisition's store.
            If _storeReqDto.StoreRqtTo.Trim() = "P" Then
                sQuery = sQuery & " nvl((SELECT NVL(PHAMEDDETL.ITN_QOH,0) FROM PHAMEDDETL,PHARMACY WHERE PHARMACY.PH_CODE =STRMEDMAST.SRC_PHACODE  "
                If CentralHospital Then
                    sQuery = sQuery & " AND PHC_MHCODE=? "
                    ' OLE DB binds "?" by position, so each AddWithValue must happen at the point
                    ' its placeholder is appended; moving one reorders the bindings.
                    Cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
                End If
                sQuery = sQuery & " and PHAMEDDETL.OU_CODE =PHARMACY.OU_CODE "
                sQuery = sQuery & " and PHAMEDDETL.IT_CODE =MEDDESC.IT_CODE),0) QOH,'N' APPROVE, "
            Else
                sQuery = sQuery & " nvl((SELECT NVL(PSTMEDDETL.ITN_QOH,0) FROM PSTMEDDETL WHERE  PSTMEDDETL.ST_CODE=STRMEDMAST.ST_CODE  "
                If CentralHospital Then
                    sQuery = sQuery & " AND PSC_MHCODE=? "
                    Cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
                End If
                sQuery = sQuery & " AND PSTMEDDETL.IT_CODE=MEDDESC.IT_CODE ),0) QOH, "
                ' The outer joins let an outlet with no approval row for this store still return a
                ' row, and NVL turns that missing approval into 'N'.
                sQuery = sQuery & " ( SELECT NVL(OUTLETSTOREAPPROVAL.OUC_APPROVAL,'N')  APPROVE  "
                sQuery = sQuery & "   FROM OUTLET,OUTLETSTOREAPPROVAL "
                sQuery = sQuery & "   WHERE OUTLET.OU_CODE = OUTLETSTOREAPPROVAL.OU_CODE(+) "
                sQuery = sQuery & "   AND OUTLETSTOREAPPROVAL.ST_CODE(+)=STRMEDMAST.ST_CODE  "
                sQuery = sQuery & "   AND OUTLET.OU_CODE=STRMEDMAST.OU_CODE  )   APPROVE, "
            End If

            ' OQOH is the item's stock in the requisitioning outlet's own PHAMEDDETL row, or 0
            ' when there is none.
            sQuery = sQuery & " nvl((SELECT NVL(PHAMEDDETL.ITN_QOH,0) FROM PHAMEDDETL    "
            sQuery = sQuery & " where  PHAMEDDETL.OU_CODE=STRMEDMAST.OU_CODE "
            If CentralHospital Then
                sQuery = sQuery & " and  PHC_MHCODE=? "
                Cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
            End If
            sQuery = sQuery & " and PHAMEDDETL.IT_CODE=STRMEDDETL.IT_CODE),0) OQOH,STRMEDMAST.OU_CODE, "

            ' AQTY is the outlet's ITN_MAXQTY for the item, defaulting to 0 when no row or no
            ' value exists.
            sQuery = sQuery & " nvl((SELECT NVL(PHAMEDDETL.ITN_MAXQTY,0) FROM PHAMEDDETL WHERE PHAMEDDETL.OU_CODE =STRMEDMAST.OU_CODE  "
            If CentralHospital Then
                sQuery = sQuery & " AND PHC_MHCODE=? "
                Cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
            End If
            sQuery = sQuery & " and phameddetl.it_code =MEDDESC.IT_CODE),0) AQTY, "

            ' PQTY sums requested minus (supplied plus cancelled) over open, uncancelled
            ' requisitions for the same item, outlet and SDC_MHCODE. For example, lines of 10
            ' requested, 4 supplied and 1 cancelled, plus 6 requested and none supplied, give 5 +
            ' 6 = 11.
            sQuery = sQuery & "(SELECT ROUND(NVL(SUM(NVL(STRD.SRN_QTY,0) - (NVL(STRD.SRN_SUPQTY,0)+NVL(STRD.SRN_CANQTY,0)) ),'0'),2) PEND_QTY "
            sQuery = sQuery & "FROM STRMEDDETL STRD,STRMEDMAST STRM "
            sQuery = sQuery & "WHERE STRM.SRC_SLNO = STRD.SRC_SLNO "
            sQuery = sQuery & "AND   STRD.IT_CODE = STRMEDDETL.IT_CODE "
            sQuery = sQuery & "AND   STRM.OU_CODE = STRMEDMAST.OU_CODE "
            sQuery = sQuery & "AND   STRD.SDC_MHCODE = STRMEDDETL.SDC_MHCODE "
            sQuery = sQuery & "AND   NVL(STRM.SRC_CLOSE,'N') = 'N' "
            sQuery = sQuery & "AND   NVL(STRM.SRC_CANCEL,'N') = 'N'"
            ' The current requisition is left out of PQTY, so its own quantities are not counted
            ' as pending against itself.
            sQuery = sQuery & " and STRM.SRC_SLNO not in (?)) PQTY,"
            Cmd.Parameters.AddWithValue("?", _storeReqDto.StoreReqSlno.Trim())

            sQuery = sQuery & " UOM.UNC_ALIAS,SRN_REMARK,MEDCATEGORY.MC_CODE MedCatCode,MCC_DESC MedCatName,"
            sQuery = sQuery & "ITC_ALIAS MedAlias,NVL(MEDDESC.ITC_ASSESTITEM,'N') ITC_ASSESTITEM, "
            sQuery = sQuery & " NVL(STRMEDDETL.SRD_DEPAUTH,'N') SRD_DEPAUTH,NVL(STRMEDDETL.SRD_GENAUTH,'N') SRD_GENAUTH, "
            ' When no UOM quantity is stored, SRN_UOMQTY falls back to the plain requested
            ' quantity.
            sQuery = sQuery & " NVL(STRMEDDETL.SRC_UOMTYPE,'N') SRC_UOMTYPE,NVL(STRMEDDETL.SRN_UOMQTY,STRMEDDETL.SRN_QTY)SRN_UOMQTY  "
            sQuery = sQuery & " FROM STRMEDDETL,MEDDESC,UOM,MEDCATEGORY,STRMEDMAST "
            sQuery = sQuery & " WHERE "
            sQuery = sQuery & " STRMEDDETL.SRC_SLNO=?"
            Cmd.Parameters.AddWithValue("?", _storeReqDto.StoreReqSlno.Trim())
            sQuery = sQuery & " AND STRMEDDETL.SRC_SLNO=STRMEDMAST.SRC_SLNO "
            sQuery = sQuery & " AND MEDDESC.UN_CODE=UOM.UN_CODE(+) "
            sQuery = sQuery & " AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE "
            sQuery = sQuery & " AND MEDDESC.IT_CODE=STRMEDDETL.IT_CODE(+)"
            sQuery = sQuery & " ORDER BY MEDDESC.ITC_DESC "

            Cmd.CommandText = sQuery
            ' DataTable.Load takes its column names from the SQL aliases, so renaming an alias
            ' changes the column callers read.
            Using ObjDR As System.Data.OleDb.OleDbDataReader = Cmd.ExecuteReader
                dt.Load(ObjDR)
            End Using
            Return dt
        Catch ex As Exception
            mySettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing, which signals a failure, as distinct from an empty
            ' table, which means no rows.
            Return Nothing
        Finally
            ' Runs on every path, including after Return, so the connection is always released.
            Cmd.Dispose()
            Con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Marks the requisition master and all of its detail lines as cancelled in one transaction. It
    ''' returns True even when no row matches the serial, because affected row counts are not
    ''' checked.
    ''' </summary>
    Public Function CancelRequisitionRequset(ByVal _storeReqDto As StoreNewRequisitionDto) As Boolean
        Dim myTrans As Data.OleDb.OleDbTransaction
        Dim Cmd As New System.Data.OleDb.OleDbCommand
        Dim Con As New System.Data.OleDb.OleDbConnection
        Dim mySettings As New AppSettings

        Try

            Con.ConnectionString = mySettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            myTrans = Con.BeginTransaction

            Cmd.Transaction = myTrans
            Dim sQuery As String
            ' Cancel Requisition Master

            sQuery = "UPDATE STRMEDMAST SET SRC_CANCEL='Y' WHERE SRC_SLNO=?"
            Cmd.CommandText = sQuery
            Cmd.Parameters.AddWithValue("?", _storeReqDto.StoreReqSlno.Trim())
            Cmd.ExecuteNonQuery()

            ' Cancel Requisition Details

            sQuery = "UPDATE STRMEDDETL SET SRC_CANCEL='Y' WHERE SRC_SLNO=?"
            Cmd.CommandText = sQuery
            ' The previous serial parameter is still attached, so it is cleared before rebinding;
            ' otherwise two values would be supplied for the one placeholder.
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("?", _storeReqDto.StoreReqSlno.Trim())
            Cmd.ExecuteNonQuery()

            ' Both updates become visible together; a failure in the detail update leaves the
            ' master unchanged as well.
            myTrans.Commit()
            Return True
        Catch ex As Exception
            mySettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If myTrans IsNot Nothing Then
                If myTrans IsNot Nothing Then myTrans.Rollback()
            End If
            Return False
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

#End Region


#Region " USERS OUTLET MARKING"

    ''' <summary>
    ''' Lists the outlets or stores assigned to a user, numbered by name, with an ACTIVE flag taken
    ''' from OU_ADD. sModule "PS" reads stores through PSTPARAM, and any other value reads outlets.
    ''' </summary>
    Public Function GetMarkedOulets(ByVal sUserCode As String, Optional ByVal sOutCode As String = "", Optional ByVal MhCode As String = "", Optional ByVal sModule As String = "") As DataTable
        Dim mySettings As New AppSettings
        Dim Cmd As New System.Data.OleDb.OleDbCommand
        Dim Con As New System.Data.OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim sQuery As String = ""
        Try

            Con.ConnectionString = mySettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            ' In the "PS" branch sOutCode is not used, and the module filter is always applied.
            If sModule = "PS" Then
                ' PARTITION BY 1 puts every row in one partition, so LBLSLNO runs 1..n in name
                ' order across the whole result.
                sQuery = "SELECT ROW_NUMBER() OVER (PARTITION BY 1 ORDER BY A.stc_DESC) LBLSLNO, "
                sQuery = sQuery & "  A.st_CODE OUT_CODE, "
                sQuery = sQuery & "  INITCAP(A.stc_DESC) OUT_NAME, "
                ' An OU_ADD of 'N' maps to '1'; anything else, including null (read as '0'), maps
                ' to 'Y'.
                sQuery = sQuery & "  DECODE(NVL(B.OU_ADD,'0'),'N','1','Y') ACTIVE "
                sQuery = sQuery & " FROM store A, "
                sQuery = sQuery & "  ASSIGN_OUTLET B,PSTPARAM P "
                sQuery = sQuery & " WHERE A.st_CODE            = B.ouc_stCODE "
                sQuery = sQuery & " AND B.US_CODE              =? "
                Cmd.Parameters.AddWithValue("?", sUserCode.Trim())
                sQuery = sQuery & " AND A.stc_STATUS           ='Y' "
                ' A null OUC_CMODULE counts as 'PS' here, so rows saved without a module still
                ' match.
                sQuery = sQuery & " AND NVL(B.OUC_CMODULE,'PS')=? "
                Cmd.Parameters.AddWithValue("?", sModule.Trim())
                sQuery = sQuery & " AND P.ST_CODE= B.OUC_STCODE "
                If Len(Trim(MhCode)) > 0 Then
                    sQuery = sQuery & "and P.PSC_MHCODE=?  "
                    Cmd.Parameters.AddWithValue("?", MhCode)
                End If
                sQuery = sQuery & " ORDER BY A.stc_DESC "
            Else
                ' The outlet branch applies the module, outlet-code and hospital filters only when
                ' the matching argument is non-blank after trimming.
                sQuery = " SELECT ROW_NUMBER( ) OVER (PARTITION BY 1 ORDER BY A.OUC_DESC) LBLSLNO,A.OU_CODE OUT_CODE,INITCAP(A.OUC_DESC) OUT_NAME,DECODE(NVL(B.OU_ADD,'0'),'N','1','Y')  ACTIVE "
                sQuery = sQuery & "FROM OUTLET A, ASSIGN_OUTLET B WHERE  A.OU_CODE  = B.OU_CODE AND B.US_CODE=? "
                Cmd.Parameters.AddWithValue("?", sUserCode.Trim())
                sQuery = sQuery & "AND  A.OUC_STATUS='Y' "
                ' In this branch a null OUC_CMODULE is read as 'IT' before comparing.
                If sModule.Trim.Length > 0 Then
                    sQuery = sQuery & "and NVL(B.OUC_CMODULE,'IT')=? "
                    Cmd.Parameters.AddWithValue("?", sModule.Trim())
                End If
                If sOutCode.Trim.Length > 0 Then
                    sQuery = sQuery & "and A.OU_CODE=? "
                    Cmd.Parameters.AddWithValue("?", sOutCode.Trim())
                End If

                If MhCode.Trim.Length > 0 Then
                    sQuery = sQuery & "and A.OUC_MHCODE=?  "
                    Cmd.Parameters.AddWithValue("?", MhCode)
                End If
                ' "NS" and "DT" further restrict rows to outlet-flagged outlets of type 'N' or 'D'
                ' respectively.
                If sModule = "NS" Then
                    sQuery = sQuery & " and A.OUC_TYPE='N' and A.OUC_OUTLET='Y' and OUC_CMODULE='NS'  "
                ElseIf sModule = "DT" Then
                    sQuery = sQuery & " and A.OUC_TYPE='D' and A.OUC_OUTLET='Y' and OUC_CMODULE='DT'  "
                End If
                sQuery = sQuery & "ORDER BY A.OUC_DESC "
            End If

            Cmd.CommandText = sQuery
            Using ObjDR As System.Data.OleDb.OleDbDataReader = Cmd.ExecuteReader
                dt.Load(ObjDR)
            End Using
            Con.Close()
            Return dt
        Catch ex As Exception
            mySettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces a user's assignments for one module. Existing rows within the hospital scope are
    ''' deleted, then one row is inserted per code in sOutCodes, all inside one transaction. Rights
    ''' is a comma list running parallel to sOutCodes and must have at least as many entries; a
    ''' shorter list throws, the work is rolled back and False is returned.
    ''' </summary>
    Public Function SaveUsersOutletMarking(ByVal sUserCode As String, ByVal sOutCodes As String, ByVal Rights As String, ByVal sMhCodes As String, ByVal CModule As String) As Boolean
        Dim myTrans As Data.OleDb.OleDbTransaction
        Dim mySettings As New AppSettings
        Dim Cmd As New System.Data.OleDb.OleDbCommand
        Dim Con As New System.Data.OleDb.OleDbConnection
        Dim sQuery As String = ""
        Dim rstxt(), OutTxt() As String
        Dim iUpStat As Boolean
        Dim iCount As Integer = 0
        Try
            Con.ConnectionString = mySettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            myTrans = Con.BeginTransaction
            Cmd.Transaction = myTrans

            ' iUpStat holds the central-hospital flag; when set, both the count and the delete are
            ' limited to outlets or stores of hospital sMhCodes.
            Dim _hospSett As Core.IndentHospitalSettingsDto = GetHospitalSettings()
            iUpStat = _hospSett.CentralHospital

            ' The PS form of the count matches ASSIGN_OUTLET.OUC_STCODE against PSTPARAM stores.
            sQuery = "SELECT COUNT(*) "
            sQuery = sQuery & "FROM ASSIGN_OUTLET "
            sQuery = sQuery & "WHERE US_CODE                 =? "
            Cmd.Parameters.AddWithValue("?", sUserCode)

            sQuery = sQuery & "AND OUC_CMODULE               =? "
            Cmd.Parameters.AddWithValue("?", CModule)


            If CModule = "PS" Then
                sQuery = sQuery & "AND assign_outlet.ouc_stcode IN "
                sQuery = sQuery & "  (SELECT st_code FROM pstparam "
                If iUpStat = True Then
                    sQuery = sQuery & "  WHERE psc_MHCODE = ? ) "
                    Cmd.Parameters.AddWithValue("?", sMhCodes)
                Else
                    sQuery = sQuery & " ) "
                End If
            Else
                ' The user and module parameters added above belong to the discarded PS text, so
                ' they are cleared and re-added for the outlet query.
                Cmd.Parameters.Clear()
                sQuery = "SELECT COUNT(*) FROM ASSIGN_OUTLET where US_CODE=?   AND OUC_CMODULE=? AND ASSIGN_OUTLET.OU_CODE In (SELECT OU_CODE FROM  OUTLET "
                Cmd.Parameters.AddWithValue("?", sUserCode)
                Cmd.Parameters.AddWithValue("?", CModule)
                If iUpStat = True Then
                    sQuery = sQuery & " WHERE OUC_MHCODE = ? "
                    Cmd.Parameters.AddWithValue("?", sMhCodes)
                End If
                sQuery = sQuery & " ) "
            End If


            Cmd.CommandText = sQuery
            ' COUNT(*) comes back as a single scalar and is converted to Integer for the test
            ' below.
            iCount = Cmd.ExecuteScalar()

            ' Deletion runs only when matching rows exist and either the user code or hospital
            ' code is non-empty; its scope mirrors the count query.
            If iCount > 0 Then
                If sUserCode.Length > 0 Or sMhCodes.Length > 0 Then
                    Cmd.Parameters.Clear()
                    sQuery = "DELETE FROM ASSIGN_OUTLET where US_CODE=? AND OUC_CMODULE=?"
                    Cmd.Parameters.AddWithValue("?", sUserCode)
                    Cmd.Parameters.AddWithValue("?", CModule)
                    If CModule = "PS" Then
                        sQuery = sQuery & "     AND ASSIGN_OUTLET.ouc_stcode In ( SELECT ST_CODE FROM  PSTPARAM  "
                        If iUpStat = True Then
                            sQuery = sQuery & " WHERE PSC_MHCODE = ?) "
                            Cmd.Parameters.AddWithValue("?", sMhCodes)
                        Else
                            sQuery = sQuery & " ) "
                        End If
                        Cmd.CommandText = sQuery
                        Cmd.ExecuteNonQuery()
                    Else
                        sQuery = sQuery & "     AND ASSIGN_OUTLET.OU_CODE In ( SELECT OU_CODE FROM  OUTLET  "
                        If iUpStat = True Then
                            sQuery = sQuery & " WHERE OUC_MHCODE = ? "
                            Cmd.Parameters.AddWithValue("?", sMhCodes)
                        End If
                        sQuery = sQuery & " ) "
                    End If
                    Cmd.CommandText = sQuery
                    Cmd.ExecuteNonQuery()
                End If
            End If

            ' For example, sOutCodes "A1,,B2" with Rights "Y,N,N" skips the empty middle entry,
            ' inserts A1 with OU_ADD 1 and inserts B2 with OU_ADD null.
            OutTxt = sOutCodes.Split(","c)
            rstxt = Rights.Split(","c)
            For i = 0 To UBound(OutTxt)
                ' Skipped entries still consume an index, so a code keeps its position-matched
                ' right.
                If OutTxt(i).Trim().Length = 0 Then Continue For
                If CModule = "PS" Then

                    sQuery = " INSERT INTO ASSIGN_OUTLET (US_CODE, ouc_stcode,OU_ADD,OUC_CMODULE)  "
                    sQuery = sQuery & "VALUES ( ?,?,?,?)"

                Else

                    sQuery = " INSERT INTO ASSIGN_OUTLET (US_CODE, OU_CODE,OU_ADD,OUC_CMODULE)  "
                    sQuery = sQuery & "VALUES ( ?,?,?,?)"

                End If
                Cmd.Parameters.Clear()
                Cmd.Parameters.AddWithValue("?", sUserCode)
                Cmd.Parameters.AddWithValue("?", OutTxt(i).Trim())
                ' Only an exact "N" stores null. Rights entries are not trimmed, so " N" stores 1.
                Cmd.Parameters.AddWithValue("?", IIf(rstxt(i) = "N", DBNull.Value, 1))
                Cmd.Parameters.AddWithValue("?", CModule)
                Cmd.CommandText = sQuery
                Cmd.ExecuteNonQuery()
            Next
            ' The deletes and inserts commit together, so a failed insert leaves the previous
            ' assignments in place.
            myTrans.Commit()
            Con.Close()
            Return True
        Catch ex As Exception
            ' Rollback happens before logging, so the connection is not holding open changes while
            ' the log is written.
            If myTrans IsNot Nothing Then
                If myTrans IsNot Nothing Then myTrans.Rollback()
            End If
            mySettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

#End Region

#Region " J-Hosp "
    ''' <summary>
    ''' Returns hospitals for a picker as MH_CODE, MHC_DESC and MHC_ALIAS, optionally filtered by a
    ''' case-insensitive substring match on sWord.
    ''' </summary>
    Public Function GetJHospList(Optional ByVal sWord As String = "") As DataTable
        Dim mySettings As New AppSettings
        Dim Cmd As New System.Data.OleDb.OleDbCommand
        Dim Con As New System.Data.OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim sQuery As String = ""
        Dim sUserCode As String = ""
        Try
            Con.ConnectionString = mySettings.GetConnectionString()
            Con.Open()
            sClinicalUser = mySettings.GetClinicalUser()
            Cmd.Connection = Con
            ' Central installations read active MULTIHOSPITAL rows; otherwise the single-site
            ' HOSPITAL table is read instead.
            If GetHospitalSettings().CentralHospital Then
                sQuery = " SELECT MH_CODE,MHC_DESC,MHC_ALIAS FROM MULTIHOSPITAL WHERE MHC_STATUS='Y'    "
                If sWord.ToString.Trim.Length > 0 Then
                    ' The same pattern is bound once per placeholder, in the order code, alias,
                    ' description. Because the word is uppercased and wrapped in %, any % or _ it
                    ' contains acts as a wildcard, and spaces are kept in the pattern.
                    sQuery = sQuery & "         AND (UPPER(MH_CODE) LIKE ? OR UPPER(MHC_ALIAS) LIKE ? OR UPPER(MHC_DESC) LIKE ?) "
                    Cmd.Parameters.AddWithValue("?", "%" & sWord.ToUpper & "%")
                    Cmd.Parameters.AddWithValue("?", "%" & sWord.ToUpper & "%")
                    Cmd.Parameters.AddWithValue("?", "%" & sWord.ToUpper & "%")
                End If
                sQuery = sQuery & " ORDER BY  MULTIHOSPITAL.MHC_DESC  "
                ' Wrapping the ordered query lets ROWNUM keep the first 50 rows in name order;
                ' applying ROWNUM to the inner query directly would cut rows before sorting.
                sQuery = "SELECT * FROM (" & sQuery & ") WHERE ROWNUM <= 50"
            Else
                ' HOSPITAL columns are aliased to the MULTIHOSPITAL names, so callers see the same
                ' columns either way; this branch has no row limit.
                sQuery = " SELECT HO_CODE MH_CODE ,HOC_NAME MHC_DESC ,HOC_NAME MHC_ALIAS FROM HOSPITAL   "
                If sWord.Trim.Length > 0 Then
                    sQuery = sQuery & " WHERE  (UPPER(HO_CODE) LIKE ? OR UPPER(HOC_NAME) LIKE ?) "
                    Cmd.Parameters.AddWithValue("?", "%" & sWord.ToUpper & "%")
                    Cmd.Parameters.AddWithValue("?", "%" & sWord.ToUpper & "%")
                End If
                sQuery = sQuery & "ORDER BY HOC_NAME "
            End If
            Cmd.CommandText = sQuery
            ' Parameters are bound only when sWord is non-blank, matching the placeholders that
            ' were appended.
            Using ObjDR As System.Data.OleDb.OleDbDataReader = Cmd.ExecuteReader
                dt.Load(ObjDR)
            End Using
            Con.Close()
            Return dt
        Catch ex As Exception
            mySettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
#End Region


End Class
