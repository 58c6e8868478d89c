' Loads the indent item lines for one store that match a given supplier or manufacturer and are
' flagged for purchase orders. It joins order-preparation rows with item master, category,
' quotation-line and tax data. It works through the class's shared connection and command objects:
' it sets the connection string, opens the connection, builds the query, binds parameters by
' position and loads the reader into a DataTable. Any exception is logged against the current web
' request and turns into a Nothing result. The command and connection are disposed on every exit.
Imports System.Web
Imports System.Reflection
Imports FentaVo.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Math
Imports System.Data.Common

Public Partial Class PharmacyStoreDAL

#Region "Indents"

#Region "Select"
    ''' <summary>
    ''' Returns the joined rows sorted by item description, or Nothing if any step throws; all three
    ''' codes are trimmed before binding.
    ''' </summary>
    Function GetINDENTSitemDetails(ByVal STCODE As String, ByVal SUCODE As String, ByVal MFCODE As String) As DataTable
        Dim _SelectQuery As String = ""
        Dim _DataTable As New DataTable
        Try
            With _sqlCon
                .ConnectionString = _appSetting.GetConnectionString()
                .Open()
            End With
            With _OleDbCommand
                .Connection = _sqlCon

                _SelectQuery = " SELECT meddesc.itc_desc, "
                _SelectQuery += "ORDERPREP.IT_CODE,    "
                _SelectQuery += "ORDERPREP.pdN_RATE,    "
                _SelectQuery += "ORDERPREP.SU_CODE  , "
                _SelectQuery += "ORDERPREP.MF_CODE  , "
                _SelectQuery += "ORDERPREP.ORN_QOH    ,      "
                _SelectQuery += "ORDERPREP.ORN_PHQOH,       "
                _SelectQuery += "ORDERPREP.ORN_MEDIUM ,     "
                _SelectQuery += "ORDERPREP.ORN_MINIMUM, "
                _SelectQuery += "ORDERPREP.ORN_MAXIMUM, "
                _SelectQuery += "ORDERPREP.ORN_REORDER, "
                _SelectQuery += "ORDERPREP.ORN_MANUAL, "
                _SelectQuery += "ORDERPREP.ORN_FREE, "
                _SelectQuery += "orderprep.st_code,      "
                _SelectQuery += "medcategory.mcc_alias, "
                _SelectQuery += " orderprep.or_Date, "
                _SelectQuery += "orderprep.in_no, "
                _SelectQuery += "orderprep.qu_no, "
                _SelectQuery += "orderprep.orc_mhcode, "
                _SelectQuery += "meddesc.TX_CODE, "
                ' NVL prefers the quotation line's purchase and free types and falls back to the
                ' item master's values when the quotation column is null.
                _SelectQuery += "ind_finyear , inc_slno, itn_slno,nvl(QUOTATIONDETL.QUC_PURTYPE,meddesc.ITC_PURTYPE) ITC_PURTYPE,nvl(QUOTATIONDETL.QUC_FRETYPE,meddesc.ITC_FRETYPE) ITC_FRETYPE, "
                _SelectQuery += "MEDDESC.ITN_LPRATE,           "
                _SelectQuery += "MEDDESC.ITN_STRIP,               "
                _SelectQuery += "MEDDESC.ITN_PACK,              "
                _SelectQuery += "MEDDESC.ITC_SALTAX,              "
                _SelectQuery += "MEDDESC.ITN_MRPACK,              "
                _SelectQuery += "MEDDESC.ITN_MRP,  MEDDESC.ITN_ORIGINALMRP,            "
                _SelectQuery += "TAX.TXC_DESC,               "
                _SelectQuery += "TAX.TXN_PURPER,              "
                _SelectQuery += "TAX.TXN_SALPER,              "
                _SelectQuery += "TAX.TXN_MRPPER,            "
                _SelectQuery += "MEDCATEGORY.MCC_STOCKABLE,               "
                _SelectQuery += "MEDCATEGORY.MCC_BATCHRQD,               "
                _SelectQuery += "MEDDESC.ITC_MRPTYPE, "
                _SelectQuery += "ORDERPREP.QUC_SLNO "
                _SelectQuery += " FROM ORDERPREP , meddesc,medcategory,tax,QUOTATIONDETL "
                _SelectQuery += "where orderprep.it_code = meddesc.it_code  "
                _SelectQuery += "and meddesc.mc_code=medcategory.mc_code "
                ' A row qualifies if either its supplier or its manufacturer equals the supplied
                ' code, so one call can match both sides.
                _SelectQuery += "AND ((ORDERPREP.SU_CODE = ? AND ORDERPREP.SU_CODE IS NOT NULL) OR (ORDERPREP.MF_CODE = ? AND ORDERPREP.MF_CODE IS NOT NULL)) "
                ' The Oracle (+) marker makes TAX the optional side, so quotation lines with no
                ' matching tax code still return, with null tax columns.
                _SelectQuery += "AND QUOTATIONDETL.TX_CODE=TAX.TX_CODE(+)  "
                _SelectQuery += "AND ORDERPREP.ST_CODE = ?  "
                _SelectQuery += "AND INC_POAUTHMARK   = 'Y' "
                _SelectQuery += "and QUOTATIONDETL.QUC_SLNO=ORDERPREP.QUC_SLNO (+) "
                _SelectQuery += "and QUOTATIONDETL.IT_CODE=ORDERPREP.IT_CODE "
                _SelectQuery += " ORDER BY ITC_DESC ASC "

                .CommandText = _SelectQuery
                .Parameters.Clear()
                ' OleDb binds ? placeholders by position, not by name, so these three calls must
                ' stay in the order supplier, manufacturer, store to match the query.
                .Parameters.AddWithValue("SUCODE", Trim(SUCODE))
                .Parameters.AddWithValue("MFCODE", Trim(MFCODE))
                .Parameters.AddWithValue("STCODE", Trim(STCODE))

                ' The Using block closes the reader before Finally disposes the connection it
                ' reads from.
                Using DReader As OleDbDataReader = .ExecuteReader
                    _DataTable.Load(DReader)
                End Using
                GetINDENTSitemDetails = _DataTable

            End With
        Catch ex As Exception
            ' Builds the log text from the method name, the exception message and
            ' HttpContext.Current's raw URL.
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing, since failures are not rethrown.
            Return Nothing
        Finally
            ' Runs after both success and failure, so the shared command and connection are
            ' released even when Return Nothing is taken.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region


#End Region

End Class
