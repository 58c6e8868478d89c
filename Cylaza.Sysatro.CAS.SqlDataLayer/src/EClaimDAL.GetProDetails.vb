' Builds and runs one Oracle query that lists the line items behind an e-claim remittance for a
' given bill, remittance number and reference number, with the detail tables chosen by the module
' code. Each module branch joins the claim result tables ECLAIMFULLYPAID and ECLAIMDENIAL to its
' billing detail tables on the activity id, and glues the parts together with UNION ALL into one
' eight-column result. The query text is built by string concatenation from the caller's values
' and the session's HoCode, then read into a DataTable through an OleDb reader. Failures are
' logged through AppSettings and reported to the caller as Nothing.
#Region "NameSpace"
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Data.OleDb
Imports FentaVo.Sysatro
#End Region

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

#Region "Product Code"

    ''' <summary>
    ''' Returns rows shaped PD_CODE, eSettled, NetAmnt, SerialNo, BmNo, BmDate, PC_CODE, SerialCode
    ''' for the given Modules value (IPC, OPC, PBL, BIL or OPR), or Nothing if anything throws. Any
    ''' other Modules value leaves the command text empty, so ExecuteReader fails and the catch path
    ''' returns Nothing. The method reads HttpContext.Current.Session("HoCode") in every branch, so
    ''' it must run inside a request whose session holds that key; a missing key makes ToString
    ''' throw and ends on the same Nothing path.
    ''' </summary>
    Public Function GetProDetails(ByVal Modules As String, _
                                  ByVal strferenceno As String, _
                                  ByVal Billno As String, _
                                  ByVal rmno As String) As DataTable

        ' Used twice: once for the connection string and again in the catch block to write the
        ' error log.
        Dim objApp As AppSettings = New AppSettings
        Dim dt As DataTable
        Dim odbCmd As System.Data.OleDb.OleDbCommand
        ' The connection and command are created before the Try so that the Finally block can
        ' dispose both on every path, including a failed Open.
        Dim odbConn As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        odbCmd = New System.Data.OleDb.OleDbCommand
        dt = New DataTable
        Dim Hosp As String
        Dim HoCode As String
        Dim cn As String = ""
        HoCode = ""
        ' Only the exact value "Y" turns on the extra per-hospital mh_code filter added after each
        ' sub-select; any other value leaves every part unfiltered by hospital.
        Hosp = GetMultihosp()
        Try
            ' Opening inside the Try means a bad connection string or an unreachable server is
            ' logged and turned into a Nothing return, not thrown to the caller.
            odbConn.ConnectionString = objApp.GetConnectionString
            odbConn.Open()
            odbCmd.Connection = odbConn
            ' Each single quote is doubled so the value can sit inside a SQL string literal; for
            ' example a bill number of AB'12 becomes AB''12 and matches the stored value AB'12.
            Billno = Replace(Billno, "'", "''")
            rmno = Replace(rmno, "'", "''")
            strferenceno = Replace(strferenceno, "'", "''")
            ' The IPC branch has ten sub-selects: services, surgery, room rent, pharmacy and bill
            ' lines, each read first from ECLAIMFULLYPAID and then from ECLAIMDENIAL. Every part
            ' must keep the same eight columns in the same order, because UNION ALL pairs columns
            ' by position.
            If Modules = "IPC" Then
                ' The leading space keeps the text valid however it is prefixed. NVL turns a null
                ' NETAMOUNT into 0, so eSettled is never null for fully paid rows. A service line
                ' with quantity 3, rate 100 and discount 30 gives NetAmnt 270.
                cn = " SELECT PATSERVICE.PD_CODE,NVL(NETAMOUNT,0) eSettled, "
                cn = cn & "       (svn_qty * svn_rate) - svn_disamt NetAmnt, "
                cn = cn & "       SV_SLNO SerialNo,'' BmNo ,SVD_DATE BmDate, "
                ' Scalar subquery that maps the service's product code to its product category. It
                ' yields null when PRODESCRIPTION has no matching row, and Oracle raises an error
                ' if more than one row matches, which sends the whole call to the catch block.
                cn = cn & "       (SELECT PC_CODE "
                cn = cn & "          FROM PRODESCRIPTION "
                cn = cn & "         WHERE PD_CODE = PATSERVICE.PD_CODE) "
                cn = cn & "          PC_CODE, "
                ' The constant SerialCode tags each row with its source table (SRV, SUR, REN, PHB,
                ' BIL, OPB or OPR), so callers can tell apart rows whose SerialNo values come from
                ' different tables.
                cn = cn & "       'SRV' SerialCode "
                cn = cn & "  FROM ECLAIMFULLYPAID, PATSERVICE "
                cn = cn & " WHERE ECLAIMFULLYPAID.ACTIVITYID = PATSERVICE.SVC_ACTIVITYID "
                ' MODULE and PRPC_COLLECTION have no table prefix, so Oracle resolves them from
                ' whichever joined table holds them. Only rows flagged 'N' for PRPC_COLLECTION are
                ' returned.
                cn = cn & "       AND MODULE = 'IPC'   AND PRPC_COLLECTION='N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "

                ' Each fragment ends with a space, so this optional filter and the UNION ALL that
                ' follows never run into the previous token whether or not the filter is added.
                If Hosp = "Y" Then
                    cn = cn & "AND PATSERVICE.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If


                ' UNION ALL keeps duplicate rows. A line that appears under both the paid and the
                ' denial table, or twice in one, is returned more than once.
                cn = cn & "UNION ALL "
                ' Surgery rows have no product code, so PD_CODE is an empty literal to keep the
                ' column count and order aligned.
                cn = cn & "SELECT '' PD_CODE,NVL(NETAMOUNT,0) eSettled, "
                ' Net surgery amount is the operation charge less the operation, theatre and
                ' anaesthesia-side discounts; for example 5000 - 500 - 200 - 100 gives 4200.
                cn = cn & "       SRN_OPERATION - SRN_OPERDIS - SRN_THEARDIS - SRN_ANTDIS NetAmnt, "
                cn = cn & "       SR_SLNO SerialNo,'' BmNo ,SRD_DATE BmDate, "
                ' The category for all surgery rows is one fixed code read from ipparam for the
                ' session hospital, not a per-line lookup. Here the session value is inserted as
                ' is, without the Trim used in the mh_code filter.
                cn = cn & "       (SELECT IPC_OPER FROM ipparam  where MH_CODE='" & HttpContext.Current.Session("HoCode") & "') PC_CODE, "
                cn = cn & "       'SUR' SerialCode "
                cn = cn & "  FROM ECLAIMFULLYPAID, PATSURGERY "
                cn = cn & " WHERE ECLAIMFULLYPAID.ACTIVITYID = PATSURGERY.SRC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'IPC'   AND PRPC_COLLECTION='N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "

                If Hosp = "Y" Then
                    cn = cn & "AND PATSURGERY.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                cn = cn & "SELECT '' PD_CODE,NVL(NETAMOUNT,0) eSettled, "
                ' Room rent is the daily amount times days less discount; for example 1500 * 4 -
                ' 600 gives 5400. Rent rows have no date, so BmDate is NULL and the category comes
                ' straight from DISRMRENTDETL.
                cn = cn & "       (RDN_AMOUNT * RDN_DAYS) - RDN_DISAMT NetAmnt, "
                cn = cn & "       RM_SLNO SerialNo,'' BmNo ,NULL BmDate, "
                cn = cn & "       DISRMRENTDETL.PC_CODE, "
                cn = cn & "       'REN' SerialCode "
                cn = cn & "  FROM ECLAIMFULLYPAID, DISRMRENTDETL "
                cn = cn & " WHERE ECLAIMFULLYPAID.ACTIVITYID = DISRMRENTDETL.RDC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'IPC'   AND PRPC_COLLECTION='N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "

                If Hosp = "Y" Then
                    cn = cn & "AND DISRMRENTDETL.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                cn = cn & "SELECT '' PD_CODE,NVL(NETAMOUNT,0) eSettled, "
                ' BDN_AMOUNT lands in the NetAmnt column of the result, because a UNION takes its
                ' column names from the first SELECT and matches the rest by position.
                cn = cn & "       BDN_AMOUNT, "
                cn = cn & "       BMC_SLNO SerialNo,BM_NO BmNo ,BMD_DATE BmDate, "
                ' All pharmacy rows share one category code taken from the IPPARAM row for the
                ' session hospital.
                cn = cn & "       (SELECT ipc_medccode FROM IPPARAM  where MH_CODE='" & HttpContext.Current.Session("HoCode") & "') PC_CODE, "
                cn = cn & "       'PHB' SerialCode "
                cn = cn & "  FROM ECLAIMFULLYPAID, PBILLDETL "
                cn = cn & " WHERE ECLAIMFULLYPAID.ACTIVITYID = pbilldetl.BDC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'IPC'   AND PRPC_COLLECTION='N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "

                If Hosp = "Y" Then
                    cn = cn & "AND pbilldetl.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                ' Bill detail rows carry their own product code and net amount, and their category
                ' is looked up from PRODESCRIPTION as for services.
                cn = cn & "SELECT PD_CODE PD_CODE,NVL(NETAMOUNT,0) eSettled, "
                cn = cn & "       BMN_NETAMT, "
                cn = cn & "       BMC_SLNO SerialNo,BM_NO BmNo ,BMD_DATE BmDate, "
                cn = cn & "       (SELECT PC_CODE "
                cn = cn & "          FROM PRODESCRIPTION "
                cn = cn & "         WHERE PD_CODE = billdetl.PD_CODE) "
                cn = cn & "          PC_CODE, "
                cn = cn & "       'BIL' SerialCode "
                cn = cn & "  FROM ECLAIMFULLYPAID, BILLDETL "
                cn = cn & " WHERE ECLAIMFULLYPAID.ACTIVITYID = billdetl.BDC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'IPC'   AND PRPC_COLLECTION='N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "

                If Hosp = "Y" Then
                    cn = cn & "AND billdetl.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                ' The second half of the IPC union repeats the same five sources against
                ' ECLAIMDENIAL. For these rows eSettled is the COPAY value, defaulting to 0 when
                ' null, rather than NETAMOUNT.
                cn = cn & "SELECT PATSERVICE.PD_CODE, NVL(COPAY,0) eSettled, "
                cn = cn & "       (svn_qty * svn_rate) - svn_disamt NetAmnt, "
                cn = cn & "       SV_SLNO SerialNo,'' BmNo ,SVD_DATE BmDate, "
                cn = cn & "       (SELECT PC_CODE "
                cn = cn & "          FROM PRODESCRIPTION "
                cn = cn & "         WHERE PD_CODE = PATSERVICE.PD_CODE) "
                cn = cn & "          PC_CODE, "
                cn = cn & "       'SRV' SerialCode "
                cn = cn & "  FROM ECLAIMDENIAL, PATSERVICE "
                ' The join, the module and the collection filter share one line here, but the
                ' conditions are the same as in the fully paid parts.
                cn = cn & " WHERE ECLAIMDENIAL.ACTIVITYID = PATSERVICE.SVC_ACTIVITYID AND MODULE = 'IPC'   AND PRPC_COLLECTION='N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "

                If Hosp = "Y" Then
                    cn = cn & "AND PATSERVICE.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If


                cn = cn & "UNION ALL "
                cn = cn & "SELECT '' PD_CODE, NVL(COPAY,0) eSettled, "
                cn = cn & "       SRN_OPERATION - SRN_OPERDIS - SRN_THEARDIS - SRN_ANTDIS NetAmnt, "
                cn = cn & "       SR_SLNO SerialNo,'' BmNo ,SRD_DATE BmDate, "
                cn = cn & "       (SELECT IPC_OPER FROM ipparam  where MH_CODE='" & HttpContext.Current.Session("HoCode") & "') PC_CODE, "
                cn = cn & "       'SUR' SerialCode "
                cn = cn & "  FROM ECLAIMDENIAL, PATSURGERY "
                cn = cn & " WHERE ECLAIMDENIAL.ACTIVITYID = PATSURGERY.SRC_ACTIVITYID AND MODULE = 'IPC'   AND PRPC_COLLECTION='N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "

                If Hosp = "Y" Then
                    cn = cn & "AND PATSURGERY.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                cn = cn & "SELECT '' PD_CODE, NVL(COPAY,0) eSettled, "
                cn = cn & "       (RDN_AMOUNT * RDN_DAYS) - RDN_DISAMT NetAmnt, "
                cn = cn & "       RM_SLNO SerialNo,'' BmNo ,NULL BmDate, "
                cn = cn & "       DISRMRENTDETL.PC_CODE, "
                cn = cn & "       'REN' SerialCode "
                cn = cn & "  FROM ECLAIMDENIAL, DISRMRENTDETL "
                cn = cn & " WHERE ECLAIMDENIAL.ACTIVITYID = DISRMRENTDETL.RDC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'IPC'   AND PRPC_COLLECTION='N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "

                If Hosp = "Y" Then
                    cn = cn & "AND DISRMRENTDETL.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                ' Denied pharmacy lines use the same IPPARAM medicine category as the fully paid
                ' pharmacy part above.
                cn = cn & "SELECT '' PD_CODE, NVL(COPAY,0) eSettled, "
                cn = cn & "       BDN_AMOUNT, "
                cn = cn & "       BMC_SLNO SerialNo,BM_NO BmNo ,BMD_DATE BmDate, "
                cn = cn & "       (SELECT ipc_medccode FROM IPPARAM  where MH_CODE='" & HttpContext.Current.Session("HoCode") & "') PC_CODE, "
                cn = cn & "       'PHB' SerialCode "
                cn = cn & "  FROM ECLAIMDENIAL, PBILLDETL "
                cn = cn & " WHERE ECLAIMDENIAL.ACTIVITYID = pbilldetl.BDC_ACTIVITYID AND MODULE = 'IPC'   AND PRPC_COLLECTION='N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "

                If Hosp = "Y" Then
                    cn = cn & "AND pbilldetl.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                ' PD_CODE is qualified with BILLDETL here and aliased back to PD_CODE, so the
                ' column still lines up with the first SELECT.
                cn = cn & "SELECT BILLDETL.PD_CODE PD_CODE, NVL(COPAY,0) eSettled, "
                cn = cn & "       BMN_NETAMT, "
                cn = cn & "       BMC_SLNO SerialNo,BM_NO BmNo ,BMD_DATE BmDate, "
                cn = cn & "       (SELECT PC_CODE "
                cn = cn & "          FROM PRODESCRIPTION "
                cn = cn & "         WHERE PD_CODE = billdetl.PD_CODE) "
                cn = cn & "          PC_CODE, "
                cn = cn & "       'BIL' SerialCode "
                cn = cn & "  FROM ECLAIMDENIAL, BILLDETL "
                cn = cn & " WHERE ECLAIMDENIAL.ACTIVITYID = billdetl.BDC_ACTIVITYID AND MODULE = 'IPC'   AND PRPC_COLLECTION='N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "

                If Hosp = "Y" Then
                    cn = cn & "AND billdetl.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

            ElseIf Modules = "OPC" Then
                ' The OPC branch has no room rent part and adds receipt detail lines tagged OPB.
                ' Its fixed surgery and pharmacy categories come from VW_OPPARAM's outpatient
                ' columns instead of IPPARAM.
                cn = " SELECT '' PD_CODE,NVL(NETAMOUNT,0) eSettled, "
                cn = cn & "       SRN_OPERATION - SRN_OPERDIS - SRN_THEARDIS - SRN_ANTDIS NetAmnt, "
                cn = cn & "       SR_SLNO SerialNo,'' BmNo ,SRD_DATE BmDate, "
                ' As in the IPC branch, this scalar subquery must return at most one row for the
                ' session hospital, or Oracle raises an error.
                cn = cn & "       (SELECT OPC_OPER FROM VW_OPPARAM where MH_CODE='" & HttpContext.Current.Session("HoCode") & "') PC_CODE, "
                cn = cn & "       'SUR' SerialCode "
                cn = cn & "  FROM ECLAIMFULLYPAID, PATSURGERY "
                cn = cn & " WHERE     ECLAIMFULLYPAID.ACTIVITYID = PATSURGERY.SRC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'OPC' "
                cn = cn & "       AND PRPC_COLLECTION = 'N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "
                If Hosp = "Y" Then
                    cn = cn & "AND PATSURGERY.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                cn = cn & "SELECT '' PD_CODE,NVL(NETAMOUNT,0) eSettled, "
                cn = cn & "       BDN_AMOUNT, "
                cn = cn & "       BMC_SLNO SerialNo,BM_NO BmNo ,BMD_DATE BmDate, "
                cn = cn & "       (SELECT opc_medccode FROM VW_OPPARAM where MH_CODE='" & HttpContext.Current.Session("HoCode") & "') PC_CODE, "
                cn = cn & "       'PHB' SerialCode "
                cn = cn & "  FROM ECLAIMFULLYPAID, PBILLDETL "
                cn = cn & " WHERE     ECLAIMFULLYPAID.ACTIVITYID = pbilldetl.BDC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'OPC' "
                cn = cn & "       AND PRPC_COLLECTION = 'N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "
                If Hosp = "Y" Then
                    cn = cn & "AND pbilldetl.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                cn = cn & "SELECT PD_CODE PD_CODE,NVL(NETAMOUNT,0) eSettled, "
                cn = cn & "       BMN_NETAMT, "
                cn = cn & "       BMC_SLNO SerialNo,BM_NO BmNo ,BMD_DATE BmDate, "
                cn = cn & "       (SELECT PC_CODE "
                cn = cn & "          FROM PRODESCRIPTION "
                cn = cn & "         WHERE PD_CODE = billdetl.PD_CODE) "
                cn = cn & "          PC_CODE, "
                cn = cn & "       'BIL' SerialCode "
                cn = cn & "  FROM ECLAIMFULLYPAID, BILLDETL "
                cn = cn & " WHERE     ECLAIMFULLYPAID.ACTIVITYID = billdetl.BDC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'OPC' "
                cn = cn & "       AND PRPC_COLLECTION = 'N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "
                If Hosp = "Y" Then
                    cn = cn & "AND billdetl.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                ' Receipt lines supply their own number, date and product code. They are mapped
                ' onto BmNo, BmDate and PD_CODE so they share the shape of the bill rows.
                cn = cn & "SELECT PD_CODE PD_CODE,NVL(NETAMOUNT,0) eSettled, "
                cn = cn & "       RPN_NETAMT, "
                cn = cn & "       RPC_SLNO SerialNo,RP_NO BmNo ,RPD_DATE BmDate, "
                cn = cn & "       (SELECT PC_CODE "
                cn = cn & "          FROM PRODESCRIPTION "
                cn = cn & "         WHERE PD_CODE = RECEIPTDETL.PD_CODE) "
                cn = cn & "          PC_CODE, "
                cn = cn & "       'OPB' SerialCode "
                cn = cn & "  FROM ECLAIMFULLYPAID, RECEIPTDETL "
                cn = cn & " WHERE     ECLAIMFULLYPAID.ACTIVITYID = RECEIPTDETL.RPC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'OPC' "
                cn = cn & "       AND PRPC_COLLECTION = 'N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "
                If Hosp = "Y" Then
                    cn = cn & "AND RECEIPTDETL.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                ' The denial half of the OPC union mirrors the four fully paid sources in the same
                ' order, with COPAY as eSettled.
                cn = cn & "SELECT '' PD_CODE, NVL(COPAY,0) eSettled, "
                cn = cn & "       SRN_OPERATION - SRN_OPERDIS - SRN_THEARDIS - SRN_ANTDIS NetAmnt, "
                cn = cn & "       SR_SLNO SerialNo,'' BmNo ,SRD_DATE BmDate, "
                cn = cn & "       (SELECT OPC_OPER FROM VW_OPPARAM where MH_CODE='" & HttpContext.Current.Session("HoCode") & "') PC_CODE, "
                cn = cn & "       'SUR' SerialCode "
                cn = cn & "  FROM ECLAIMDENIAL, PATSURGERY "
                cn = cn & " WHERE     ECLAIMDENIAL.ACTIVITYID = PATSURGERY.SRC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'OPC' "
                cn = cn & "       AND PRPC_COLLECTION = 'N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "
                If Hosp = "Y" Then
                    cn = cn & "AND PATSURGERY.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                cn = cn & "SELECT '' PD_CODE, NVL(COPAY,0) eSettled, "
                cn = cn & "       BDN_AMOUNT, "
                cn = cn & "       BMC_SLNO SerialNo,BM_NO BmNo ,BMD_DATE BmDate, "
                cn = cn & "       (SELECT opc_medccode FROM VW_OPPARAM where MH_CODE='" & HttpContext.Current.Session("HoCode") & "') PC_CODE, "
                cn = cn & "       'PHB' SerialCode "
                cn = cn & "  FROM ECLAIMDENIAL, PBILLDETL "
                cn = cn & " WHERE     ECLAIMDENIAL.ACTIVITYID = pbilldetl.BDC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'OPC' "
                cn = cn & "       AND PRPC_COLLECTION = 'N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "
                If Hosp = "Y" Then
                    cn = cn & "AND pbilldetl.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                cn = cn & "SELECT billdetl.PD_CODE PD_CODE, NVL(COPAY,0) eSettled, "
                cn = cn & "       BMN_NETAMT, "
                cn = cn & "       BMC_SLNO SerialNo,BM_NO BmNo ,BMD_DATE BmDate, "
                cn = cn & "       (SELECT PC_CODE "
                cn = cn & "          FROM PRODESCRIPTION "
                cn = cn & "         WHERE PD_CODE = billdetl.PD_CODE) "
                cn = cn & "          PC_CODE, "
                cn = cn & "       'BIL' SerialCode "
                cn = cn & "  FROM ECLAIMDENIAL, BILLDETL "
                cn = cn & " WHERE     ECLAIMDENIAL.ACTIVITYID = billdetl.BDC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'OPC' "
                cn = cn & "       AND PRPC_COLLECTION = 'N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "
                If Hosp = "Y" Then
                    cn = cn & "AND billdetl.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                ' The last OPC part ends the string with the optional hospital filter, so nothing
                ' needs to follow it before execution.
                cn = cn & "SELECT RECEIPTDETL.PD_CODE PD_CODE, NVL(COPAY,0) eSettled, "
                cn = cn & "       RPN_NETAMT, "
                cn = cn & "       RPC_SLNO SerialNo,RP_NO BmNo ,RPD_DATE BmDate, "
                cn = cn & "       (SELECT PC_CODE "
                cn = cn & "          FROM PRODESCRIPTION "
                cn = cn & "         WHERE PD_CODE = RECEIPTDETL.PD_CODE) "
                cn = cn & "          PC_CODE, "
                cn = cn & "       'OPB' SerialCode "
                cn = cn & "  FROM ECLAIMDENIAL, RECEIPTDETL "
                cn = cn & " WHERE     ECLAIMDENIAL.ACTIVITYID = RECEIPTDETL.RPC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'OPC' "
                cn = cn & "       AND PRPC_COLLECTION = 'N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "
                If Hosp = "Y" Then
                    cn = cn & "AND RECEIPTDETL.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

            ElseIf Modules = "PBL" Then
                ' The PBL branch reads only pharmacy lines. Its category depends on whether the
                ' pharmacy bill master marks the bill as inpatient or outpatient.
                cn = " SELECT '' PD_CODE,NVL(NETAMOUNT,0) eSettled, "
                cn = cn & "       BDN_AMOUNT, "
                cn = cn & "       BMC_SLNO SerialNo,BM_NO BmNo ,BMD_DATE BmDate, "
                ' DECODE compares the master's BMC_IPOP with 'IP'. For 'IP' it takes ipc_medccode
                ' from IPPARAM; for any other value, including null or a missing master row, it
                ' takes opc_medccode from VW_OPPARAM.
                cn = cn & "       DECODE ( (SELECT BMC_IPOP "
                cn = cn & "                   FROM PBILLMAST "
                cn = cn & "                  WHERE BMC_SLNO = pbilldetl.BMC_SLNO), "
                cn = cn & "               'IP', (SELECT ipc_medccode FROM IPPARAM where MH_CODE='" & HttpContext.Current.Session("HoCode") & "'), "
                cn = cn & "               (SELECT opc_medccode FROM VW_OPPARAM where MH_CODE='" & HttpContext.Current.Session("HoCode") & "')) "
                cn = cn & "          PC_CODE, "
                cn = cn & "       'PHB' SerialCode "
                cn = cn & "  FROM ECLAIMFULLYPAID, PBILLDETL "
                cn = cn & " WHERE     ECLAIMFULLYPAID.ACTIVITYID = pbilldetl.BDC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'PBL' "
                cn = cn & "       AND PRPC_COLLECTION = 'N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "
                If Hosp = "Y" Then
                    cn = cn & "AND pbilldetl.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                ' Same pharmacy lines from ECLAIMDENIAL, with COPAY as eSettled and the same
                ' inpatient or outpatient category choice.
                cn = cn & "SELECT '' PD_CODE, NVL(COPAY,0) eSettled, "
                cn = cn & "       BDN_AMOUNT, "
                cn = cn & "       BMC_SLNO SerialNo,BM_NO BmNo ,BMD_DATE BmDate, "
                cn = cn & "       DECODE ( (SELECT BMC_IPOP "
                cn = cn & "                   FROM PBILLMAST "
                cn = cn & "                  WHERE BMC_SLNO = pbilldetl.BMC_SLNO), "
                cn = cn & "               'IP', (SELECT ipc_medccode FROM IPPARAM where MH_CODE='" & HttpContext.Current.Session("HoCode") & "'), "
                cn = cn & "               (SELECT opc_medccode FROM VW_OPPARAM where MH_CODE='" & HttpContext.Current.Session("HoCode") & "')) "
                cn = cn & "          PC_CODE, "
                cn = cn & "       'PHB' SerialCode "
                cn = cn & "  FROM ECLAIMDENIAL, PBILLDETL "
                cn = cn & " WHERE     ECLAIMDENIAL.ACTIVITYID = pbilldetl.BDC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'PBL' "
                cn = cn & "       AND PRPC_COLLECTION = 'N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "
                If Hosp = "Y" Then
                    cn = cn & "AND pbilldetl.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

            ElseIf Modules = "BIL" Then
                ' The BIL branch has two parts: bill detail lines under fully paid claims, then
                ' the same lines under denied claims.
                cn = " SELECT PD_CODE PD_CODE,NVL(NETAMOUNT,0) eSettled, "
                cn = cn & "       BMN_NETAMT, "
                cn = cn & "       BMC_SLNO SerialNo,BM_NO BmNo ,BMD_DATE BmDate, "
                cn = cn & "       (SELECT PC_CODE "
                cn = cn & "          FROM PRODESCRIPTION "
                cn = cn & "         WHERE PD_CODE = billdetl.PD_CODE) "
                cn = cn & "          PC_CODE, "
                cn = cn & "       'BIL' SerialCode "
                cn = cn & "  FROM ECLAIMFULLYPAID, BILLDETL "
                cn = cn & " WHERE     ECLAIMFULLYPAID.ACTIVITYID = billdetl.BDC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'BIL' "
                cn = cn & "       AND PRPC_COLLECTION = 'N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "
                If Hosp = "Y" Then
                    cn = cn & "AND billdetl.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                ' Mirrors the fully paid bill part. Only the claim table and the eSettled source,
                ' COPAY instead of NETAMOUNT, differ.
                cn = cn & "SELECT BILLDETL.PD_CODE PD_CODE, NVL(COPAY,0) eSettled, "
                cn = cn & "       BMN_NETAMT, "
                cn = cn & "       BMC_SLNO SerialNo,BM_NO BmNo ,BMD_DATE BmDate, "
                cn = cn & "       (SELECT PC_CODE "
                cn = cn & "          FROM PRODESCRIPTION "
                cn = cn & "         WHERE PD_CODE = billdetl.PD_CODE) "
                cn = cn & "          PC_CODE, "
                cn = cn & "       'BIL' SerialCode "
                cn = cn & "  FROM ECLAIMDENIAL, BILLDETL "
                cn = cn & " WHERE     ECLAIMDENIAL.ACTIVITYID = billdetl.BDC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'BIL' "
                cn = cn & "       AND PRPC_COLLECTION = 'N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "
                If Hosp = "Y" Then
                    cn = cn & "AND billdetl.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If
            ElseIf Modules = "OPR" Then
                ' The OPR branch reads the same RECEIPTDETL source as the OPC receipt part, but
                ' tags its rows OPR rather than OPB, so callers can tell which module produced
                ' them.
                cn = " SELECT RECEIPTDETL.PD_CODE PD_CODE,NVL(NETAMOUNT,0) eSettled, "
                cn = cn & "       RPN_NETAMT, "
                cn = cn & "       RPC_SLNO SerialNo,RP_NO BmNo ,RPD_DATE BmDate, "
                cn = cn & "       (SELECT PC_CODE "
                cn = cn & "          FROM PRODESCRIPTION "
                cn = cn & "         WHERE PD_CODE = RECEIPTDETL.PD_CODE) "
                cn = cn & "          PC_CODE, "
                cn = cn & "       'OPR' SerialCode "
                cn = cn & "  FROM ECLAIMFULLYPAID, RECEIPTDETL "
                cn = cn & " WHERE     ECLAIMFULLYPAID.ACTIVITYID = RECEIPTDETL.RPC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'OPR' "
                cn = cn & "       AND PRPC_COLLECTION = 'N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "
                If Hosp = "Y" Then
                    cn = cn & "AND RECEIPTDETL.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

                cn = cn & "UNION ALL "
                ' Denial half of OPR, with COPAY as eSettled. It is the last part appended for
                ' this module.
                cn = cn & "SELECT RECEIPTDETL.PD_CODE PD_CODE, NVL(COPAY,0) eSettled, "
                cn = cn & "       RPN_NETAMT, "
                cn = cn & "       RPC_SLNO SerialNo,RP_NO BmNo ,RPD_DATE BmDate, "
                cn = cn & "       (SELECT PC_CODE "
                cn = cn & "          FROM PRODESCRIPTION "
                cn = cn & "         WHERE PD_CODE = RECEIPTDETL.PD_CODE) "
                cn = cn & "          PC_CODE, "
                cn = cn & "       'OPR' SerialCode "
                cn = cn & "  FROM ECLAIMDENIAL, RECEIPTDETL "
                cn = cn & " WHERE     ECLAIMDENIAL.ACTIVITYID = RECEIPTDETL.RPC_ACTIVITYID "
                cn = cn & "       AND MODULE = 'OPR' "
                cn = cn & "       AND PRPC_COLLECTION = 'N' "
                cn = cn & " AND BILLNO='" & Billno & "' "
                cn = cn & " AND REM_NO='" & rmno & "' "
                cn = cn & " AND REFERENCENO='" & strferenceno & "' "
                If Hosp = "Y" Then
                    cn = cn & "AND RECEIPTDETL.mh_code='" & HttpContext.Current.Session("HoCode").ToString.Trim() & "' "
                End If

            End If
            ' The whole statement runs as one round trip. It only reaches here with text for the
            ' five known module codes; otherwise it is still the empty string it started as.
            odbCmd.CommandText = cn
            ' Load builds the table's columns from the reader's result columns, so the names come
            ' from the first SELECT's aliases (and, for unaliased expressions, whatever name the
            ' provider reports). The Using block closes the reader before the connection is
            ' closed.
            Using dr As System.Data.OleDb.OleDbDataReader = odbCmd.ExecuteReader
                dt.Load(dr)
            End Using
            ' Closing here returns the connection before the table is handed back; the Finally
            ' block still disposes it, and disposing after Close does no harm.
            odbConn.Close()
            Return dt
        Catch ex As Exception
            ' The log entry records the class and method name, the exception message and the
            ' request's raw URL, and passes the exception object itself to the log writer.
            Dim objApps As AppSettings = objApp
            objApps.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table on any failure, so they must check
            ' for Nothing before reading rows.
            Return Nothing
        Finally
            ' Runs after both the Return in the Try and the Return in the Catch, so the command
            ' and connection are released on success and on failure alike.
            odbCmd.Dispose()
            odbConn.Dispose()
        End Try
    End Function

#End Region

End Class
