' Records multi-level approval decisions on supplier quotation detail rows and reads quotation
' data for conversion, using OleDb commands against QUOTATIONDETLSUPP and related tables.
' SaveSelectionProcessLevels opens its own connection and transaction. For each row, it writes the
' current level's user code only while the next level's user column is still empty, and commits
' all rows together. The two read methods share the class-level connection, command and settings
' objects: each call sets the connection string, opens the connection, and disposes both in
' Finally. The catch blocks log through SaveTextToFile with the request URL and return Nothing or
' False.
Imports System.Data.OleDb
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PharmacyStoreDAL

#Region "My Variables"
#End Region

#Region "Order Processing"

#Region "Supplier Change"

    ''' <summary>
    ''' Save Selection Requisition ListNo Wise
    ''' </summary>
    ''' <param name="selectionProcessList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveSelectionProcessLevels(ByVal selectionProcessList As List(Of SelectionProcessLevelsDTO), ByVal UserCode As String, ByVal LevelType As String)
        ' The method creates its own AppSettings, command and connection rather than using the
        ' class-level ones, so the transaction in trmt covers only this call.
        Dim _mAppSettings As New AppSettings
        Dim objSQlCmd As New OleDb.OleDbCommand
        Dim SQLCON As New OleDb.OleDbConnection
        Dim retval As String
        Dim retvalQuery As String = ""
        Dim objResult As Object
        Dim regresult As Object
        Dim bookingresult1 As Object
        Dim bookingresult As New DataTable
        Dim dtReqInfo As New DataTable
        Dim trmt As OleDb.OleDbTransaction
        Dim levelcode As String = ""
        Dim QucSlNo As String = ""

        SQLCON.ConnectionString = _mAppSettings.GetConnectionString()
        SQLCON.Open()
        objSQlCmd.Connection = SQLCON
        ' Every UPDATE issued in the loop runs in this one transaction, so a batch of rows is
        ' committed or rolled back as a whole.
        trmt = SQLCON.BeginTransaction
        objSQlCmd.Transaction = trmt

        Try


            ' All level checks and updates for every list item reuse the same command object, so
            ' Parameters.Clear before each statement keeps earlier values from being bound again.
            For Each selRequisitionProcessList In selectionProcessList
                With selRequisitionProcessList
                    ' LevelType chooses which approver column is written: L1, L2 and L3 set
                    ' QUC_ACTIVE plus US_CODE_LV1, LV2 or LV3, while L4 sets US_CODE_LV4 with the
                    ' rejection flag and item selection type.
                    Select Case LevelType

                        Case "L1"
                            ' Level one may be changed only while the level two user column is
                            ' still DBNull for this QUC_SLNO/ITC_SLNO pair. L2 and L3 repeat the
                            ' same check one level higher.
                            retvalQuery = "SELECT US_CODE_LV2 FROM QUOTATIONDETLSUPP WHERE  QUC_SLNO  = ? AND  ITC_SLNO  = ?"
                            objSQlCmd.CommandText = retvalQuery
                            objSQlCmd.Parameters.Clear()
                            ' OleDb binds ? placeholders by position, so the order of the
                            ' AddWithValue calls must match the order of the ? marks; the names
                            ' given here are not used for matching. If(x, "") replaces a Nothing
                            ' property with an empty string.
                            objSQlCmd.Parameters.AddWithValue("@QUC_SLNO", If(.QucSlNo, ""))
                            objSQlCmd.Parameters.AddWithValue("@ITC_SLNO", If(.ItcSlNo, ""))
                            regresult = objSQlCmd.ExecuteScalar()

                            If IsDBNull(regresult) = True Then

                                ' Only the UPDATE text is built here; it becomes CommandText at
                                ' the shared ExecuteNonQuery after End Select.
                                retvalQuery = " UPDATE  QUOTATIONDETLSUPP  SET  QUC_ACTIVE  = ?, "
                                retvalQuery += " US_CODE_LV1  = ? WHERE  QUC_SLNO  = ? AND  ITC_SLNO  = ?  "
                                objSQlCmd.Parameters.Clear()
                                objSQlCmd.Parameters.AddWithValue("@QUC_ACTIVE", If(CStr(.QucActive), ""))
                                objSQlCmd.Parameters.AddWithValue("@US_CODE_LV1", If(UserCode, ""))
                                objSQlCmd.Parameters.AddWithValue("@QUC_SLNO", If(.QucSlNo, ""))
                                objSQlCmd.Parameters.AddWithValue("@ITC_SLNO", If(.ItcSlNo, ""))


                            Else
                                ' Returning here leaves the Try without reaching Commit, so
                                ' updates made for earlier items in the list are not committed.
                                ' The Finally block still disposes the command and connection, and
                                ' the caller receives a String instead of a Boolean.
                                Return "Can't Edit. Level Two is already processed."
                            End If


                        Case "L2"
                            retvalQuery = "SELECT US_CODE_LV3 FROM QUOTATIONDETLSUPP WHERE  QUC_SLNO  = ? AND  ITC_SLNO  = ?"
                            objSQlCmd.CommandText = retvalQuery
                            objSQlCmd.Parameters.Clear()
                            objSQlCmd.Parameters.AddWithValue("@QUC_SLNO", If(.QucSlNo, ""))
                            objSQlCmd.Parameters.AddWithValue("@ITC_SLNO", If(.ItcSlNo, ""))
                            regresult = objSQlCmd.ExecuteScalar()

                            If IsDBNull(regresult) = True Then

                                retvalQuery = " UPDATE  QUOTATIONDETLSUPP  SET  QUC_ACTIVE  = ?, "
                                retvalQuery += " us_code_lv2  = ? WHERE  QUC_SLNO  = ? AND  ITC_SLNO  = ?  "
                                objSQlCmd.Parameters.Clear()
                                objSQlCmd.Parameters.AddWithValue("@QUC_ACTIVE", If(CStr(.QucActive), ""))
                                objSQlCmd.Parameters.AddWithValue("@US_CODE_LV2", If(UserCode, ""))
                                objSQlCmd.Parameters.AddWithValue("@QUC_SLNO", If(.QucSlNo, ""))
                                objSQlCmd.Parameters.AddWithValue("@ITC_SLNO", If(.ItcSlNo, ""))


                            Else
                                Return "Can't Edit. Level Three is already processed."
                            End If



                        Case "L3"
                            retvalQuery = "SELECT US_CODE_LV4 FROM QUOTATIONDETLSUPP WHERE  QUC_SLNO  = ? AND  ITC_SLNO  = ?"
                            objSQlCmd.CommandText = retvalQuery
                            objSQlCmd.Parameters.Clear()
                            objSQlCmd.Parameters.AddWithValue("@QUC_SLNO", If(.QucSlNo, ""))
                            objSQlCmd.Parameters.AddWithValue("@ITC_SLNO", If(.ItcSlNo, ""))
                            regresult = objSQlCmd.ExecuteScalar()

                            If IsDBNull(regresult) = True Then

                                retvalQuery = " UPDATE  QUOTATIONDETLSUPP  SET  QUC_ACTIVE  = ?, "
                                retvalQuery += " us_code_lv3  = ? WHERE  QUC_SLNO  = ? AND  ITC_SLNO  = ?  "
                                objSQlCmd.Parameters.Clear()
                                objSQlCmd.Parameters.AddWithValue("@QUC_ACTIVE", If(CStr(.QucActive), ""))
                                objSQlCmd.Parameters.AddWithValue("@US_CODE_LV3", If(UserCode, ""))
                                objSQlCmd.Parameters.AddWithValue("@QUC_SLNO", If(.QucSlNo, ""))
                                objSQlCmd.Parameters.AddWithValue("@ITC_SLNO", If(.ItcSlNo, ""))

                            Else
                                Return "Can't Edit. Level Four is already processed."
                            End If

                        Case "L4"
                            ' L4 does no next-level check and branches only on whether the remarks
                            ' value is DBNull. The second branch's UPDATE leaves QUC_REMARKS
                            ' unchanged.
                            If Not IsDBNull(.QucRemarks) Then
                                retvalQuery = " UPDATE  QUOTATIONDETLSUPP  SET  REJUCTED  = ?,QUC_REMARKS=?, "
                                retvalQuery += " US_CODE_LV4  = ?,QUC_ITEMSELTYPE=? WHERE  QUC_SLNO  = ? AND  ITC_SLNO  = ?  "
                                objSQlCmd.Parameters.Clear()
                                objSQlCmd.Parameters.AddWithValue("@REJUCTED", If(CStr(.QucRejucted), ""))
                                objSQlCmd.Parameters.AddWithValue("@QUC_REMARKS", If(.QucRemarks, ""))
                                objSQlCmd.Parameters.AddWithValue("@US_CODE_LV4", If(UserCode, ""))
                                objSQlCmd.Parameters.AddWithValue("@QUC_ITEMSELTYPE", If(CStr(.QucItemseltype), ""))
                                objSQlCmd.Parameters.AddWithValue("@QUC_SLNO", If(.QucSlNo, ""))
                                objSQlCmd.Parameters.AddWithValue("@ITC_SLNO", If(.ItcSlNo, ""))

                            Else
                                retvalQuery = " UPDATE  QUOTATIONDETLSUPP  SET  REJUCTED  = ?, "

                                retvalQuery += " US_CODE_LV4  = ?,QUC_ITEMSELTYPE=? WHERE  QUC_SLNO  = ? AND  ITC_SLNO  = ?  "
                                objSQlCmd.Parameters.Clear()
                                objSQlCmd.Parameters.AddWithValue("@REJUCTED", If(CStr(.QucRejucted), ""))
                                objSQlCmd.Parameters.AddWithValue("@US_CODE_LV4", If(UserCode, ""))
                                objSQlCmd.Parameters.AddWithValue("@QUC_ITEMSELTYPE", If(CStr(.QucItemseltype), ""))
                                objSQlCmd.Parameters.AddWithValue("@QUC_SLNO", If(.QucSlNo, ""))
                                objSQlCmd.Parameters.AddWithValue("@ITC_SLNO", If(.ItcSlNo, ""))

                            End If

                    End Select


                    ' This is the single execution point for whichever UPDATE the Select Case
                    ' prepared for the current item.
                    objSQlCmd.CommandText = retvalQuery
                    objSQlCmd.ExecuteNonQuery()

                End With

            Next

            ' Commit happens only after every item in the list has been updated.
            trmt.Commit()
            SQLCON.Close()
            ' Success returns Boolean True, while a level conflict returns a message String, so
            ' callers must check the value and type of the Object result.
            Return True
        Catch ex As Exception
            ' Rolling back removes all updates made in this call, so no partial batch remains.
            trmt.Rollback()
            _mAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objSQlCmd.Dispose()
            SQLCON.Dispose()
        End Try

    End Function


#End Region

#End Region

#Region "Quotation/Rate ContractConversion"


#Region "Supplier Change"


    ''' <summary>
    '''Get Param
    ''' </summary>
    ''' <param name="Store"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function ConfirmQuotationSupOrManufWise(ByVal Store As String) As Object
        Dim Query As String = ""
        Dim regresult As New DataTable
        Dim bookingresult As Object = New Object


        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' NVL turns a null PSN_QUOTMANUFWISE into 'N'. If no PSTPARAM row exists for the
            ' store, ExecuteScalar returns Nothing instead. Store is trimmed before binding so
            ' padded codes still match.
            Query = "SELECT NVL(PSN_QUOTMANUFWISE,'N') FROM PSTPARAM WHERE ST_CODE = ?"
            _OleDbCommand.CommandText = Query
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("@ST_CODE", Trim(Store))

            bookingresult = _OleDbCommand.ExecuteScalar()

            Return bookingresult


        Catch Exp As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            ' Nothing is also the result when no PSTPARAM row matches, so the return value alone
            ' does not separate an error from a missing row.
            Return Nothing
        Finally

            ' Finally runs after the Return in the Try as well, so the shared command and
            ' connection are disposed on every path out of this method.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try


    End Function



#End Region


    ''' <summary>
    '''Get Quotation Entire Quotation Details Based upon MH CODE  & Date
    ''' </summary>
    ''' <param name="MHCODE"></param>
    ''' <param name="FrmDate"></param>
    ''' <param name="ToDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetData_QuotationConversion(ByVal MHCODE As String, ByVal FrmDate As Date, ByVal ToDate As Date) As DataTable
        Dim query As String = ""
        Dim regresult As New DataTable

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' The query selects active quotation lines: the master must not be cancelled or
            ' transferred and the detail must be active. Each line is joined to its item, generic
            ' combination and category. NVL treats null flags as 'N', so a null QUC_ACTIVE
            ' excludes the line.
            query = " SELECT QUOTATIONMASTSUPP.QUD_DATE ,                "
            query += "QUOTATIONMASTSUPP.QUC_DESC , QUOTATIONMASTSUPP.QUD_EXPIRY, "
            query += "QUOTATIONMASTSUPP.QUC_CANCEL MQUC_CANCEL, QUOTATIONMASTSUPP.QUC_SLNO,       "
            query += "QUOTATIONMASTSUPP.QU_NO, QUOTATIONDETLSUPP.IT_CODE,  MEDDESC.ITC_DESC, "
            query += "QUOTATIONDETLSUPP.QUN_RATE,     "
            query += "QUOTATIONDETLSUPP.QUN_QTY,  "
            query += "QUOTATIONDETLSUPP.QUN_DISPER, QUN_DISAMT, QUOTATIONDETLSUPP.QUN_FREEQTY, "
            query += "TAX.TXC_DESC,             "
            query += "MEDGENCOMB.CMC_DESC, "
            query += "QUOTATIONDETLSUPP.QUC_ACTIVE,QUOTATIONDETLSUPP.ITC_SLNO, "
            query += "QUOTATIONDETLSUPP.QUC_CANCEL DQUC_CANCEL,    QUOTATIONDETLSUPP.QUC_REMARKS,                 "
            query += "MEDDESC.MC_CODE,MEDDESC.CM_CODE,QUOTATIONMASTSUPP.QUC_FINYEAR,''  ITEMCD, QUOTATIONDETLSUPP.TX_CODE, "
            query += "QUOTATIONMASTSUPP.TRANSFER,    MEDCATEGORY.MCC_ALIAS, "
            query += "QUOTATIONDETLSUPP.MF_CODE, "
            ' Manufacturer and supplier names come from scalar subqueries, so a missing match
            ' yields null rather than dropping the row. SUC_TERMS is returned only for suppliers
            ' whose SUC_STATUS is 'Y'.
            query += "(SELECT MEDMANUF.MFC_DESC FROM MEDMANUF  WHERE MEDMANUF.MF_CODE=QUOTATIONDETLSUPP.MF_CODE) MEDQUC_MFDESC, "
            query += "QUOTATIONMASTSUPP.SU_CODE, "
            query += " (SELECT SUPPLIER.SUC_NAME  FROM SUPPLIER  WHERE SUPPLIER.SU_CODE = QUOTATIONMASTSUPP.SU_CODE) SUC_NAME,"
            query += " (SELECT SUC_TERMS FROM SUPPLIER WHERE NVL(SUC_STATUS,'N') = 'Y' AND SU_CODE = QUOTATIONMASTSUPP.SU_CODE) SUC_TERMS, "
            query += "QUOTATIONMASTSUPP.QUC_MFCODE,  "
            query += "QUOTATIONMASTSUPP.SU_CODE,QUOTATIONMASTSUPP.QUC_MFCODE,  "
            query += "(SELECT MEDMANUF.MFC_DESC FROM MEDMANUF  WHERE MEDMANUF.MF_CODE=QUOTATIONMASTSUPP.QUC_MFCODE) QUC_MFDESC, "
            query += "QUOTATIONDETLSUPP.QUN_NETUNITRATE NETFIGURE,MEDDESC.ITC_STRENGTH, QUC_ITEMSELTYPE, QUOTATIONDETLSUPP.QUN_NETAMT "
            query += "FROM  QUOTATIONMASTSUPP,QUOTATIONDETLSUPP,TAX,MEDGENCOMB,MEDDESC,MEDCATEGORY "
            query += "WHERE (NVL(QUOTATIONMASTSUPP.QUC_CANCEL,'N')) ='N' AND "
            query += "(NVL(QUOTATIONDETLSUPP.QUC_ACTIVE,'N')) ='Y' AND "
            query += "(NVL(QUOTATIONMASTSUPP.TRANSFER,'N')) ='N' AND "
            query += "(QUOTATIONDETLSUPP.IT_CODE =  MEDDESC.IT_CODE) AND "
            query += "(MEDDESC.CM_CODE =  MEDGENCOMB.CM_CODE) AND "
            query += "( MEDDESC.MC_CODE   =  MEDCATEGORY.MC_CODE) AND "
            ' The (+) marks an Oracle outer join, so lines without a matching TAX row still
            ' appear, with a null TXC_DESC.
            query += "(QUOTATIONDETLSUPP.TX_CODE = TAX.TX_CODE(+)) AND "
            query += "(QUOTATIONMASTSUPP.QUC_SLNO = QUOTATIONDETLSUPP.QUC_SLNO) AND "
            query += "(QUOTATIONMASTSUPP.QUC_MHCODE = ?) and     "

            ' The dates are concatenated into the text, not bound. Formatting with
            ' InvariantCulture matches the dd/MM/yyyy mask, and any time part of the Date
            ' arguments is dropped. When FrmDate and ToDate are both 5 March, the range is 05/03
            ' 00:00:00 through 05/03 23:59:59 of that year, so the whole ToDate day is included.
            query += "( QUOTATIONMASTSUPP.QUD_DATE >= to_date('" & FrmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')) and "
            query += "( QUOTATIONMASTSUPP.QUD_DATE <= to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))              "
            ' Sorting by item description, then rate, puts each item's lowest quoted rate first
            ' within its group.
            query += "ORDER BY MEDDESC.ITC_DESC,QUOTATIONDETLSUPP.QUN_RATE, "
            query += "QUOTATIONMASTSUPP.QUD_DATE,QUOTATIONMASTSUPP.QU_NO "

            _OleDbCommand.CommandText = query
            _OleDbCommand.Parameters.Clear()
            ' QUC_MHCODE is the only ? placeholder in the query, so this is the only parameter; it
            ' is trimmed before binding.
            _OleDbCommand.Parameters.AddWithValue("@QUC_MHCODE", Trim(MHCODE))
            ' Load reads every row into regresult, and Using closes the reader before Finally
            ' disposes the connection.
            Using myreader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                regresult.Load(myreader)
            End Using

            Return regresult

        Catch Exp As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            ' On error the caller gets Nothing rather than an empty DataTable, so a null check is
            ' needed before reading rows.
            Return Nothing
        Finally

            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try

    End Function


#End Region


End Class
