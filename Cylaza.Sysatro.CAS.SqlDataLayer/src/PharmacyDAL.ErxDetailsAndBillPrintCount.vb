' Runs pharmacy billing queries and one update against an Oracle-style database through OleDb. The
' SQL uses NVL, DECODE, ROWNUM and (+) outer joins. Each method opens its own connection from the
' AppSettings connection string and binds positional "?" parameters in the same order as the
' placeholders. It runs its statement and disposes the command and connection in Finally, so no
' state is shared between calls. GetLastBMCSLNO returns a bmc_slno, and GetRefundAmount,
' GetPrintCount and UpdateBillForPrint take that kind of value as their key. Failures are written
' to SaveTextToFile; most methods then return Nothing, False or 0, while GetLinkedPatient and
' GetLastBMCSLNO rethrow.
Imports System.Data.OleDb
Imports FentaVo.Mediware.CAS.Core
Imports System.Web

Partial Public Class PharmacyDAL
#Region "Global Variable declaration"

#End Region

#Region "Save and Update functions"

#Region "Pharmacy - Select Scheme for patient (OP/ IP)"
    ''' <summary>
    ''' Selects the scheme wise copay % for Op/Ip  pharamcy bill ITEM WISE AND PTYPE WISE
    ''' </summary>
    Public Function GetCopayWithScheme(ByVal sccode As String, ByVal billtype As String, ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String) As String
        ' Returns the copay percentage of the first matching scheme row as a string. NVL turns a
        ' null percentage into '0', so a found row never yields DBNull. When no row matches,
        ' ExecuteScalar gives Nothing and the method returns Nothing.
        Dim oDBConection As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim oTransaction As OleDb.OleDbTransaction
        Dim oAppSett As New AppSettings
        Dim sqlstr As String = ""
        Dim scopaywscheme As String = ""
        Try
            With oDBConection
                .ConnectionString = oAppSett.GetConnectionString
                .Open()
            End With

            With ocmd
                .Connection = oDBConection
                oTransaction = oDBConection.BeginTransaction
                .Transaction = oTransaction
                ' Only billtype "I" reads SCHEMEIP and filters on RC_CODE. Any other value,
                ' including Nothing (which VB compares as ""), reads SCHEMEOP, where rccode is not
                ' used.
                If billtype = "I" Then
                    sqlstr = "     SELECT nvl(SCN_COPAYPER,'0') SCN_COPAYPER" & _
                                                       " FROM SCHEMEIP " & _
                                                           "WHERE SC_CODE = ?" & _
                                                           " AND RC_CODE = ? "
                    ' A null SC_STATUS counts as 'Y', so schemes with no status are treated as
                    ' active.
                    sqlstr = sqlstr & "  AND PD_CODE = ? and nvl(SC_STATUS,'Y')='Y' AND SCC_MHCODE =? "
                    ' OleDb ignores parameter names and binds by position, so these four must stay
                    ' in the order sccode, rccode, pdcode, mhcode. Null arguments are sent as "".
                    .Parameters.AddWithValue("?", If(sccode, ""))
                    .Parameters.AddWithValue("?", If(rccode, ""))
                    .Parameters.AddWithValue("?", If(pdcode, ""))
                    .Parameters.AddWithValue("?", If(mhcode, ""))
                Else
                    sqlstr = "     SELECT nvl(SCN_COPAYPER,'0') SCN_COPAYPER" & _
                                                      " FROM SCHEMEOP " & _
                                                          "WHERE SC_CODE = ?" & _
                                                          "  AND PD_CODE = ? and  "


                    sqlstr = sqlstr & "  nvl(SC_STATUS,'Y')='Y' AND SCC_MHCODE =?  "
                    ' The outpatient query has three placeholders, bound in the order sccode,
                    ' pdcode, mhcode.
                    .Parameters.AddWithValue("?", If(sccode, ""))
                    .Parameters.AddWithValue("?", If(pdcode, ""))
                    .Parameters.AddWithValue("?", If(mhcode, ""))
                End If
                .CommandText = sqlstr
                ' ExecuteScalar returns the first column of the first row. The check and the read
                ' each execute the query, so both see the same parameters.
                If (Not IsDBNull(.ExecuteScalar)) Then
                    scopaywscheme = .ExecuteScalar
                End If
                Return scopaywscheme
            End With
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request.RawUrl, so it expects to run inside
            ' an ASP.NET request. The same pattern repeats in every method below.
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure returns Nothing, the same value the caller gets when no scheme row
            ' matches.
            Return Nothing
        Finally
            ocmd.Dispose()
            oDBConection.Dispose()
        End Try

    End Function

#End Region

#Region "Pharmacy - Get Phaparam"
    ''' <summary>
    ''' Loads the pharmacy parameter flags for one hospital code and unit into a DataTable. Most
    ''' flags default to 'N' through NVL, but PHC_ZeroStockItem is returned as stored and may be
    ''' DBNull. The table is empty when no row matches and Nothing on error.
    ''' </summary>
    Public Function GetPhaparamDetails(ByVal oucode As String, ByVal mhcode As String) As DataTable
        Dim oAppSett As New AppSettings
        Dim odt As New DataTable
        Dim oDBConection As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim sqlstr As String = ""
        Dim odr As OleDbDataReader
        Try
            With oDBConection
                .ConnectionString = oAppSett.GetConnectionString
                .Open()
            End With
            With ocmd
                .Connection = oDBConection
                sqlstr = " SELECT nvl(PHC_SEP_CASHCOLLECTION,'N')  PHC_SEP_CASHCOLLECTION,NVL(PHC_PTNO_REQ,'N')PHC_PTNO_REQ,"
                sqlstr = sqlstr & "PHC_ZeroStockItem, nvl(PHC_CASHTYPE,'N') PHC_CASHTYPE,nvl(PHC_CREDITTYPE,'N') PHC_CREDITTYPE,nvl(PSC_REQSELECTION,'N')PSC_REQSELECTION,  "
                sqlstr = sqlstr & "nvl(PHC_COMPLITYPE,'N') PHC_COMPLITYPE,nvl(PHC_IPPATENTTYPE,'N') PHC_IPPATENTTYPE,nvl(PHC_OPCREDITTYPE,'N') PHC_OPCREDITTYPE  "

                sqlstr = sqlstr & "FROM PHAPARAM WHERE PHC_MHCODE=? AND OU_CODE=? "
                ' The SQL filters PHC_MHCODE before OU_CODE, so mhcode is bound first, even though
                ' oucode comes first in the method signature.
                .Parameters.AddWithValue("?", If(mhcode, ""))
                .Parameters.AddWithValue("?", If(oucode, ""))
                .CommandText = sqlstr
                odr = .ExecuteReader
                Using odr
                    odt.Load(odr)
                End Using
                ' Closing here releases the connection before return; the Dispose in Finally still
                ' runs and is harmless on a closed connection.
                oDBConection.Close()
                Return odt
            End With
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            ocmd.Dispose()
            oDBConection.Dispose()
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Builds the dispensing lines for one drug request (dr_slno) in one unit, one row per request
    ''' detail line that is not marked or cancelled. Co, CoPayAmt, PK, Saved, Removed, Edited and
    ''' CANCEL_FLAG are constant literals that give every row the same starting values. Slno is
    ''' ROWNUM and ItemSlno is ROWNUM + 1, so the first row gets 1 and 2.
    ''' </summary>
    Public Function GetPharmacyErxDetails(ByVal drslno As String, ByVal oucode As String) As DataTable
        Dim oAppSett As New AppSettings
        Dim sqlStr As String = ""
        Dim odt As New DataTable
        Dim oDBConection As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Try
            With oDBConection
                .ConnectionString = oAppSett.GetConnectionString
                .Open()
            End With
            With ocmd
                .Connection = oDBConection
                sqlStr = "  SELECT ROWNUM Slno, "
                sqlStr = sqlStr & "          nvl(PTN_DISPER,0)  Disc, "
                sqlStr = sqlStr & "           nvl(PTN_DISAMT,0) DiscAmt, "
                sqlStr = sqlStr & "         '0' Co, "
                sqlStr = sqlStr & "         '0.00' CoPayAmt, "

                ' INSURED is 'Y' only when the line has no denial code and a nonzero payment
                ' amount. Examples: no denial and payment 25 gives 'Y'; no denial and null payment
                ' becomes 0 and gives 'N'; any denial code gives 'N'.
                sqlStr = sqlStr & "        decode( NVL(PATDRGREQDET.DENIALCODE,'N') ,'N' ,  decode(nvl(PATDRGREQDET.PAYMENTAMOUNT,0) ,0, 'N','Y'),'N') INSURED, "


                sqlStr = sqlStr & "         'N' PK, "
                sqlStr = sqlStr & "         '0' Saved, "
                sqlStr = sqlStr & "         '0' Removed, "
                sqlStr = sqlStr & "         '0' Edited, "
                sqlStr = sqlStr & "         ROWNUM + 1 ItemSlno, "
                sqlStr = sqlStr & "         ITC_DRGCODE,patdrgreqdet.ptn_erxrejqty_cancld,patdrgreqdet.ptc_erxrejqty_canuser,"
                sqlStr = sqlStr & "         patdrgreqdet.dr_slno,patdrgreqdet.it_code,patdrgreqmst.us_code,'' CANCEL_FLAG, "
                sqlStr = sqlStr & "         meddesc.itc_desc, "
                sqlStr = sqlStr & "         PATDRGREQMST.IP_NO, "
                sqlStr = sqlStr & "         BED.BDC_NO, "
                sqlStr = sqlStr & "         PATDRGREQMST.DO_CODE DO_CODE, "
                sqlStr = sqlStr & "         DOCTOR.DOC_NAME DOC_NAME, "
                sqlStr = sqlStr & "         NVL (meddesc.itc_breakable, 'N') itc_breakable, "
                sqlStr = sqlStr & "         PATDRGREQMST.PT_NO PT_NO, "
                sqlStr = sqlStr & "         NVL (meddesc.itn_breakqty, 1) itn_breakqty, "
                sqlStr = sqlStr & "         medcategory.mcc_stockable,Medcategory.Mcc_Alias, "
                sqlStr = sqlStr & "         medcategory.MCC_BATCHRQD, meddesc.itn_mrp, "
                ' Builds the denial reason as code, " - ", description, for example "A1 - text".
                ' With a null code, the outer join to ECLAIMDENIALCODE finds no row, so the result
                ' is empty.
                sqlStr = sqlStr & "         TRIM(PATDRGREQDET.DENIALCODE || decode(nvl(PATDRGREQDET.DENIALCODE,'N'),'N','',' - ') || DENIAL_DESCR) denialreason,  "
                sqlStr = sqlStr & "         PATDRGREQDET.ITN_RATE, "
                sqlStr = sqlStr & "         medcategory.mc_code, "
                sqlStr = sqlStr & "         PATDRGREQDET.IT_CODE, "
                ' qty is the ordered quantity less the eRx deducted quantity. For example, DRN_QTY
                ' 10 with 3 deducted gives 7; a null deduction counts as 0.
                sqlStr = sqlStr & "          patdrgreqdet.drn_qty - NVL(patdrgreqdet.ptn_erx_deductqty ,0) qty , "
                sqlStr = sqlStr & "         SUM (PATDRGREQDET.drn_order) drn_order, "
                sqlStr = sqlStr & "         PATDRGREQDET.Dosage, "
                ' pend_qty sums ordered minus sold. For example, 10 ordered and 4 sold gives 6; a
                ' null DRN_SALEQTY counts as 0.
                sqlStr = sqlStr & "         SUM (PATDRGREQDET.DRN_QTY - NVL (PATDRGREQDET.DRN_SALEQTY, 0)) "
                sqlStr = sqlStr & "            pend_qty,PATDRGREQDET.DRN_QTY, "
                sqlStr = sqlStr & "         PATDRGREQDET.REMARKS REMARKS, "
                sqlStr = sqlStr & "         PATDRGREQDET.days, "
                sqlStr = sqlStr & "         NVL (PHAMEDDETL.itn_qoh, 0) fullqty, "
                sqlStr = sqlStr & "         PHAPARAM.PSN_CESS, "
                sqlStr = sqlStr & "         NVL (itn_losse, 0) looseqty, "
                sqlStr = sqlStr & "         NVL (PHAMEDDETL.ITN_REMINLVL, 0) ITN_REMINLVL, "
                sqlStr = sqlStr & "         PATDRGREQMST.CO_CODE, "
                sqlStr = sqlStr & "         PATDRGREQMST.drc_pkcode, "
                sqlStr = sqlStr & "         UOM.UNC_ALIAS,patdrgreqmst.ins_slno, "
                sqlStr = sqlStr & "         PATIENT.SC_CODE,PATDRGREQMST.ERXREFNO,PATDRGREQMST.MEMBERID, "
                sqlStr = sqlStr & "         NVL(meddesc.ITC_DEFSALETYPE,'N')ITC_DEFSALETYPE,nvl(meddesc.ITN_PACK,'0')ITN_PACK,nvl(meddesc.ITN_STRIP,'0')ITN_STRIP,NVL(PATIENTSHARE,0) PATIENTSHARE,  "
                ' Medtype concatenates one letter per flag set to 'Y', in the fixed order H, V, R,
                ' C. For example, a hazardous controlled drug gives "HC", and an item with no
                ' flags gives an empty value.
                sqlStr = sqlStr & "         Decode(Nvl(Meddesc.Itc_Hazardous,'N'),'Y','H','') || Decode(Nvl(Meddesc.Itc_Highvalue,'N'),'Y','V','') || "
                sqlStr = sqlStr & "         Decode(Nvl(Meddesc.Itc_Highrisk,'N'),'Y','R','') || Decode(Nvl(Itc_Controlleddrug,'N'),'Y','C','') Medtype, "
                sqlStr = sqlStr & "         Nvl(Meddesc.Itn_Originalmrp,0) Itn_Originalmrp, "
                sqlStr = sqlStr & "         Nvl(Meddesc.Tx_Code,'') Tx_Code, "
                sqlStr = sqlStr & "         Nvl(Tax.Txc_Desc,'') Txc_Desc, "
                sqlStr = sqlStr & "         Nvl(Tax.Txn_Salper,0) Txn_Salper, "
                sqlStr = sqlStr & "         Nvl(Itn_Sgstper,0) Itn_Sgstper, "
                sqlStr = sqlStr & "         Nvl(Itn_Cgstper,0) Itn_Cgstper "
                sqlStr = sqlStr & "    FROM PATDRGREQDET, "
                sqlStr = sqlStr & "         meddesc, "
                sqlStr = sqlStr & "         medcategory, "
                sqlStr = sqlStr & "         phameddetl, "
                sqlStr = sqlStr & "         PATDRGREQMST, "
                sqlStr = sqlStr & "         UOM, "
                sqlStr = sqlStr & "         doctor, "
                sqlStr = sqlStr & "         ipadmiss, "
                sqlStr = sqlStr & "         bed, "
                sqlStr = sqlStr & "         phaparam, "
                sqlStr = sqlStr & "         PATIENT,ECLAIMDENIALCODE,Tax "
                sqlStr = sqlStr & "   WHERE     "
                sqlStr = sqlStr & "              UOM.UN_CODE = MEDDESC.UN_CODE "
                ' DOCTOR, UOM, MEDCATEGORY and PATDRGREQMST are inner joins, so a line is dropped
                ' if any of those rows is missing.
                sqlStr = sqlStr & "         AND PATDRGREQMST.DO_CODE = DOCTOR.DO_CODE "
                ' The (+) outer joins keep requests that have no IP_NO; their IP admission and
                ' BDC_NO columns come back null.
                sqlStr = sqlStr & "         AND IPADMISS.IP_NO(+) = PATDRGREQMST.IP_NO "
                sqlStr = sqlStr & "         AND BED.BD_CODE(+) = IPADMISS.BD_CODE "
                sqlStr = sqlStr & "         AND PATDRGREQMST.DR_SLNO = PATDRGREQDET.DR_SLNO "
                sqlStr = sqlStr & "         AND medcategory.mc_code = meddesc.mc_code "
                sqlStr = sqlStr & "         AND meddesc.it_code = PATDRGREQDET.it_code "
                ' A null DRC_MARK counts as 'N', so only lines with a mark set are excluded. The
                ' same condition appears again further down.
                sqlStr = sqlStr & "         AND NVL (PATDRGREQDET.DRC_MARK, 'N') = 'N' "
                sqlStr = sqlStr & "         AND meddesc.it_code = phameddetl.it_code(+) "
                ' Each parameter is added right after its placeholder is appended, which keeps
                ' positional binding aligned. Both unit placeholders bind the same oucode.
                sqlStr = sqlStr & "         AND phameddetl.ou_code(+) = ? "
                .Parameters.AddWithValue("?", If(oucode, ""))
                sqlStr = sqlStr & "         AND PHAPARAM.OU_CODE =? "
                .Parameters.AddWithValue("?", If(oucode, ""))
                sqlStr = sqlStr & "         AND PATDRGREQMST.PT_NO = PATIENT.PT_NO(+)          "
                sqlStr = sqlStr & "         And Meddesc.Tx_Code                  = Tax.Tx_Code(+) "
                sqlStr = sqlStr & "         and (patdrgreqdet.IT_CODE = MEDDESC.IT_CODE) and "
                sqlStr = sqlStr & "               (PATDRGREQDET.DENIALCODE = ECLAIMDENIALCODE.DENIAL_CODE(+)) and                "
                sqlStr = sqlStr & "               (nvl(DRC_mark,'N')  ='N') AND patdrgreqmst.dr_slno = patdrgreqdet.dr_slno and  "
                ' Lines with a cancelled eRx reject quantity above zero are left out; a null
                ' quantity counts as 0 and is kept. drslno binds the last placeholder.
                sqlStr = sqlStr & "               NVL(patdrgreqdet.ptn_erxrejqty_cancld,0) <= 0 and ( patdrgreqdet.dr_slno = ?)  "
                .Parameters.AddWithValue("?", If(drslno, ""))

                ' Oracle requires every non-aggregated select expression in GROUP BY, including
                ' ROWNUM and the Medtype and NVL expressions repeated word for word. A column
                ' added to the SELECT must be added here too, or the query fails.
                sqlStr = sqlStr & "  GROUP BY meddesc.itc_desc, "
                sqlStr = sqlStr & "         meddesc.itc_breakable, "
                sqlStr = sqlStr & "         meddesc.itn_breakqty, "
                sqlStr = sqlStr & "         medcategory.mcc_stockable, "
                sqlStr = sqlStr & "         medcategory.MCC_BATCHRQD, "
                sqlStr = sqlStr & "         meddesc.itn_mrp, "
                sqlStr = sqlStr & "         medcategory.mc_code, "
                sqlStr = sqlStr & "         PATDRGREQDET.IT_CODE, "
                sqlStr = sqlStr & "         PATDRGREQDET.Dosage, "
                sqlStr = sqlStr & "         PATDRGREQDET.REMARKS, "
                sqlStr = sqlStr & "         PATDRGREQDET.days, "
                sqlStr = sqlStr & "         PHAMEDDETL.itn_qoh, "
                sqlStr = sqlStr & "         PHAMEDDETL.itn_losse, "
                sqlStr = sqlStr & "         PHAMEDDETL.ITN_REMINLVL, "
                sqlStr = sqlStr & "         PATDRGREQMST.CO_CODE, "
                sqlStr = sqlStr & "         PATDRGREQMST.drc_pkcode, "
                sqlStr = sqlStr & "         UOM.UNC_ALIAS, "
                sqlStr = sqlStr & "         ROWNUM, "
                sqlStr = sqlStr & "         PATDRGREQMST.IP_NO, "
                sqlStr = sqlStr & "         BED.BDC_NO, "
                sqlStr = sqlStr & "         PATDRGREQMST.PT_NO, "
                sqlStr = sqlStr & "         PATDRGREQMST.DO_CODE, "
                sqlStr = sqlStr & "         DOCTOR.DOC_NAME, "
                sqlStr = sqlStr & "         PHAPARAM.PSN_CESS,PATDRGREQMST.ERXREFNO,PATDRGREQMST.MEMBERID, "
                sqlStr = sqlStr & "         PATIENT.SC_CODE,PATDRGREQDET.DRN_QTY,PATDRGREQDET.DENIALCODE, "
                sqlStr = sqlStr & "         DENIAL_DESCR,PATDRGREQDET.ITN_RATE, "
                sqlStr = sqlStr & "         patdrgreqdet.ptn_erx_deductqty, "
                sqlStr = sqlStr & "         PATDRGREQDET.PAYMENTAMOUNT, ITC_DRGCODE, "
                sqlStr = sqlStr & "         patdrgreqdet.ptn_erxrejqty_cancld,patdrgreqdet.ptc_erxrejqty_canuser, "
                sqlStr = sqlStr & "         patdrgreqdet.dr_slno,patdrgreqdet.it_code,patdrgreqmst.us_code, "
                sqlStr = sqlStr & "         meddesc.ITC_DEFSALETYPE,meddesc.ITN_PACK,meddesc.ITN_STRIP,patdrgreqmst.ins_slno,PATIENTSHARE,PTN_DISPER,PTN_DISAMT,Medcategory.Mcc_Alias,  "
                sqlStr = sqlStr & "         Decode(Nvl(Meddesc.Itc_Hazardous,'N'),'Y','H','') || Decode(Nvl(Meddesc.Itc_Highvalue,'N'),'Y','V','') || "
                sqlStr = sqlStr & "         Decode(Nvl(Meddesc.Itc_Highrisk,'N'),'Y','R','') || Decode(Nvl(Itc_Controlleddrug,'N'),'Y','C',''),Nvl(Meddesc.Itn_Originalmrp,0),"
                sqlStr = sqlStr & "         Nvl(Meddesc.Tx_Code,'') , "
                sqlStr = sqlStr & "         Nvl(Tax.Txc_Desc,''), "
                sqlStr = sqlStr & "         Nvl(Tax.Txn_Salper,0), "
                sqlStr = sqlStr & "         Nvl(Itn_Sgstper,0), "
                sqlStr = sqlStr & "         Nvl(Itn_Cgstper,0)  "

                .CommandText = sqlStr
                ' Returning inside Using disposes the reader before the Finally disposes the
                ' command and connection. The filled DataTable stays usable after that.
                Using rd = .ExecuteReader()
                    odt.Load(rd)
                    Return odt
                End Using

            End With

        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            ocmd.Dispose()
            oDBConection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the patients merged under a main patient number, excluding rows whose relation is
    ''' 'SF', with each patient's address, mobile and doctor. Relation codes FT, UL and MT become
    ''' Father, Uncle and Mother; any other code gives a null relations value. Sex F or M becomes
    ''' Female or Male, and anything else gives null. The doctor join is outer, so patients with no
    ''' matching doctor are still listed.
    ''' </summary>
    Public Function GetLinkedPatient(ByVal mainptno As String) As DataTable
        Dim oAppSett As New AppSettings
        Dim oDBConection As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim odt As New DataTable

        Dim sql As String = ""
        Try
            With oDBConection
                .ConnectionString = oAppSett.GetConnectionString()
                .Open()
            End With

            With ocmd
                .Connection = oDBConection

                sql = " select PATIENTMERGEDETL.PTC_SUBPTNO , "
                sql = sql & "case when PATIENTMERGEDETL.PTC_RELATION ='FT' then 'Father' "
                sql = sql & "when  PATIENTMERGEDETL.PTC_RELATION ='UL' then 'Uncle' "
                sql = sql & " when PATIENTMERGEDETL.PTC_RELATION ='MT' then 'Mother' "
                sql = sql & " when PATIENTMERGEDETL.PTC_RELATION ='UL' then 'Uncle' "
                sql = sql & " end as relations , "
                sql = sql & " PATIENT.PTC_PTNAME ,PATIENT.PTC_LOADD1 ,PATIENT.PTC_LOADD2 ,PATIENT.PTC_LOADD3,PATIENT.PTC_LOADD4, "
                sql = sql & " PATIENT.PTC_MOBILE,case when PATIENT.PTC_SEX='F' then 'Female' "
                sql = sql & "when PATIENT.PTC_SEX='M' then 'Male' "
                sql = sql & " end as Gender , PATIENT.DO_CODE ,DOCTOR.DOC_NAME   "
                sql = sql & "  from patientmergedetl,patient,doctor "
                sql = sql & "where DOCTOR.DO_CODE (+)=PATIENT.DO_CODE  "
                sql = sql & "and  PATIENT.PT_NO =PATIENTMERGEDETL.PTC_SUBPTNO   "
                sql = sql & "and  PATIENTMERGEDETL.PTC_MAINPTNO =? "
                ' The main patient number placeholder comes before the 'SF' filter is appended,
                ' and that filter has no parameter, so one bound value is enough.
                .Parameters.AddWithValue("?", If(mainptno, ""))
                sql = sql & " and PATIENTMERGEDETL.PTC_RELATION <>'SF' "
                .CommandText = sql
                odt.Clear()
                Using odr As OleDbDataReader = .ExecuteReader
                    odt.Load(odr)
                End Using
                oDBConection.Close()
                Return odt

            End With
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")


            ' Unlike most methods here, this one logs the error and then rethrows it wrapped, so
            ' callers must handle the exception.
            Throw New Exception("Failed ", ex)
        Finally
            ocmd.Dispose()
            oDBConection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the refund total for one bill as a string: (sum of amounts minus sum of discounts)
    ''' plus tax plus cess, over return lines whose MRC_CANCEL is not 'Y'. A null cancel flag counts
    ''' as not cancelled. Example: amounts 100 and 50, discount 10, tax 5, cess 0 gives 150 − 10 + 5
    ''' + 0 = 145.
    ''' </summary>
    Public Function GetRefundAmount(ByVal bmcslno As String) As String
        Dim oDBConection As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim oTransaction As OleDb.OleDbTransaction
        Dim oAppSett As New AppSettings
        Dim sqlstr As String = ""
        Dim drawbillamt As String = ""
        Try
            With oDBConection
                .ConnectionString = oAppSett.GetConnectionString
                .Open()
            End With

            With ocmd
                .Connection = oDBConection
                oTransaction = oDBConection.BeginTransaction
                .Transaction = oTransaction

                sqlstr = " SELECT NVL ( "
                sqlstr = sqlstr & "            (NVL (SUM (MRN_AMOUNT), 0) - NVL (SUM (MRN_DISAMT), 0)) "
                sqlstr = sqlstr & "          + NVL (SUM (MRN_SALETAX), 0) "
                sqlstr = sqlstr & "          + NVL (SUM (MRN_CESS), 0), "
                sqlstr = sqlstr & "          0) "
                sqlstr = sqlstr & "  FROM MRETDETL "
                ' The query aggregates with no GROUP BY, so it always returns one row. With no
                ' matching lines, every sum is null and the NVL wrappers make the result 0.
                sqlstr = sqlstr & " WHERE BMC_SLNO = ? " & " AND NVL (MRC_CANCEL, 'N') <> 'Y' "
                .Parameters.AddWithValue("?", If(bmcslno, ""))

                .CommandText = sqlstr
                If (Not IsDBNull(.ExecuteScalar)) Then
                    drawbillamt = .ExecuteScalar
                End If
                ' Returns "" only if the scalar is DBNull, which the NVL wrapping keeps from
                ' happening. Errors return Nothing.
                Return drawbillamt
            End With
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            ocmd.Dispose()
            oDBConection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Finds the bmc_slno that sorts highest for a bill number, hospital code and unit, optionally
    ''' limited to one patient. ORDER BY DESC puts that row first, and ExecuteScalar reads it. If no
    ''' bill matches, ExecuteScalar gives Nothing, which passes the DBNull test, so Nothing is
    ''' returned. "0" is returned only when the first bmc_slno is null.
    ''' </summary>
    Public Function GetLastBMCSLNO(ByVal billno As String, ByVal mhcode As String, ByVal oucode As String, ByVal Pt_No As String) As String
        Dim oAppset As New AppSettings
        Dim oDBConection As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim sSQL As String = ""
        Dim suser As String = ""
        Dim drslno As String = ""
        Dim dr_data As String = "0"
        Try
            With oDBConection
                .ConnectionString = oAppset.GetConnectionString
                .Open()
            End With
            suser = oAppset.GetClinicalUser

            With ocmd
                .Connection = oDBConection
                sSQL = " select  bmc_slno  from pbillmast where BM_NO=? and mh_code=?  "
                .Parameters.AddWithValue("?", If(billno, ""))
                .Parameters.AddWithValue("?", If(mhcode, ""))
                sSQL = sSQL & "and ou_code=? "
                .Parameters.AddWithValue("?", If(oucode, ""))
                ' VB treats Nothing as equal to "", so a null or empty Pt_No skips the patient
                ' filter. The parameter is added only together with its placeholder, which keeps
                ' the positions aligned.
                If Pt_No <> "" Then
                    sSQL = sSQL & "AND PT_NO=? "
                    .Parameters.AddWithValue("?", Pt_No)
                End If
                sSQL = sSQL & "ORDER BY bmc_slno DESC "
                .CommandText = sSQL
                If (IsDBNull(.ExecuteScalar)) Then
                Else
                    dr_data = .ExecuteScalar
                End If
                drslno = dr_data
                Return drslno
            End With
        Catch ex As Exception
            oAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Errors are logged and rethrown wrapped, so callers never receive a default value on
            ' failure.
            Throw New Exception("Failed ", ex)

        Finally
            ocmd.Dispose()
            oDBConection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes printcount into BMN_PRINTCOPY for one bill inside a transaction. It commits and
    ''' returns True, and on any exception it rolls back and returns False. printcount is an
    ''' Integer, so it goes into the SQL text as digits, while bmcslno is bound. The affected row
    ''' count is ignored, so a bmcslno with no matching bill still returns True.
    ''' </summary>
    Public Function UpdateBillForPrint(ByVal bmcslno As String, ByVal printcount As Integer) As Boolean
        Dim oDBConection As New OleDb.OleDbConnection
        Dim ocmd As New OleDb.OleDbCommand
        Dim oTransaction As OleDb.OleDbTransaction = Nothing
        Dim oAppSett As New AppSettings
        Dim sqlstr As String = ""
        Try
            With oDBConection
                .ConnectionString = oAppSett.GetConnectionString
                .Open()
            End With

            With ocmd
                .Connection = oDBConection
                oTransaction = oDBConection.BeginTransaction
                .Transaction = oTransaction

                sqlstr = "     update pbillmast set BMN_PRINTCOPY =  " & printcount & "  where bmc_slno = ? "
                .Parameters.AddWithValue("?", If(bmcslno, ""))


                .CommandText = sqlstr
                .ExecuteNonQuery()
                oTransaction.Commit()
                Return True
            End With
        Catch ex As Exception
            ' oTransaction starts as Nothing, so rollback is attempted only when BeginTransaction
            ' succeeded before the failure.
            If oTransaction IsNot Nothing Then oTransaction.Rollback()
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            ocmd.Dispose()
            oDBConection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads BMN_PRINTCOPY for one bill, the same column UpdateBillForPrint writes. A null value
    ''' reads as 1 through NVL.
    ''' </summary>
    Public Function GetPrintCount(ByVal bmcslno As String) As Integer
        Dim oDBConection As New OleDb.OleDbConnection
        Dim ocmd As New OleDb.OleDbCommand
        Dim oTransaction As OleDb.OleDbTransaction
        Dim oAppSett As New AppSettings
        Dim sqlstr As String = ""
        ' printcount is a String, and VB converts it to Integer on return. When no bill matches,
        ' ExecuteScalar yields Nothing, which converts to 0, the same value returned on error.
        Dim printcount As String = 0
        Try
            With oDBConection
                .ConnectionString = oAppSett.GetConnectionString
                .Open()
            End With

            With ocmd
                .Connection = oDBConection
                oTransaction = oDBConection.BeginTransaction
                .Transaction = oTransaction

                sqlstr = "select NVL(BMN_PRINTCOPY,1) BMN_PRINTCOPY from pbillmast where bmc_slno=?  "
                .Parameters.AddWithValue("?", If(bmcslno, ""))

                .CommandText = sqlstr
                If (Not IsDBNull(.ExecuteScalar)) Then
                    printcount = .ExecuteScalar
                End If
                Return printcount
            End With
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return 0
        Finally
            ocmd.Dispose()
            oDBConection.Dispose()
        End Try

    End Function
#End Region

End Class
