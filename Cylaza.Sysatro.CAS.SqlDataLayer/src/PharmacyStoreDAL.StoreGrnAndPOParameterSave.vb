' Saves three groups of store settings (common, GRN and purchase-order) from a StoreParameterDto,
' each group in its own method with the same flow. Each method opens an OLE DB connection, starts
' one transaction, runs one or two parameterized UPDATEs, inserts one Applog audit row, and
' commits. Any exception rolls back whatever ran, is written to the log through AppSettings, and
' makes the method return False. Placeholders are positional "?" markers, so the order of the
' AddWithValue calls must match the order of the markers in the SQL text. The audit row reads
' UserCode and HoCode from the current HTTP session, so these methods only work inside a web
' request.
Imports Cylaza.Sysatro.CAS.Core
Imports System
Imports System.Data.SqlClient
Imports System.Data.Sql
Imports System.Data.OleDb
Imports System.Web.HttpContext
Imports System.Reflection

Partial Public Class PharmacyStoreDAL

#Region "Save Methods"

    ''' <summary>
    ''' Writes the common store settings to the PSTPARAM row for stcode and three settings to the
    ''' HOSPITAL row for hocode, then logs the change. It returns True only after all three
    ''' statements are committed.
    ''' </summary>
    Public Function SaveStoreCommonParameters(ByVal storeParameter As StoreParameterDto, ByVal stcode As String, ByVal hocode As String) As Boolean
        Dim oledbTrn As OleDbTransaction = Nothing
        ' appset supplies both the connection string and the error logger used in the Catch block.
        Dim appset As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim oledbCmd As New OleDbCommand
        ' Holds the SQL text and is rebuilt before each statement that runs on the shared command.
        Dim chrTranType As String = ""
        Try
            oledbConn.ConnectionString = appset.GetConnectionString()
            oledbConn.Open()
            oledbCmd.Connection = oledbConn
            ' The transaction starts before any statement runs, so the two updates and the audit
            ' insert are committed together or rolled back together. The command must carry this
            ' transaction, or ExecuteNonQuery on a connection with an open transaction throws.
            oledbTrn = oledbConn.BeginTransaction
            oledbCmd.Transaction = oledbTrn

            With storeParameter
                chrTranType = "  UPDATE ""PSTPARAM"" SET ""PSN_LPONO"" = ?, ""PSN_LPUNO"" = ?, ""PSN_DAMAGE"" = ?, ""PSN_PCLNO"" = ?, "
                chrTranType = chrTranType & "  ""PSN_LGRNO"" = ?, " _
                            & " ""PSN_PURET"" = ?, ""PSN_LINDNO"" = ?, ""PSN_LSINO"" =  ?, "
                chrTranType = chrTranType & "  ""PSC_BARCODE"" = ?, ""PSC_AUTOREFRESH"" =  ?, PSN_DAYS = ?,PSN_PSTEXP =?," _
                            & "  ""PSC_DLNO1"" = ?, " _
                            & " ""PSC_DLNO2"" = ?, ""PSC_DLNO3"" = ?, ""PSC_DLNO4"" =  ?, "
                ' The SQL pattern 'dd/mm/yyyy' reads a day/month/year string. It matches the .NET
                ' "dd/MM/yyyy" used when formatting the three date values below, where MM is month
                ' and mm would be minutes.
                chrTranType = chrTranType & "  ""PSD_STDATE"" =  to_date(?,'dd/mm/yyyy'), " _
                            & " ""PSD_CUTOFFDT"" = to_date(?,'dd/mm/yyyy'), ""PSN_EXPBATCH"" = ?, "
                chrTranType = chrTranType & "  ""PSC_CESS"" = ?, " _
                            & " ""PSD_DLDATE"" = to_date(?,'dd/mm/yyyy'), "
                chrTranType = chrTranType & "  ""PSN_A_VALUE"" = ?, " _
                            & " ""PSN_B_VALUE"" = ?, ""PSN_C_VALUE"" = ?, ""PSN_AGE1"" =  ?, "
                chrTranType = chrTranType & "  ""PSN_AGE2"" = ?, " _
                            & " ""PSN_AGE3"" = ?, ""PSN_AGE4"" = ?, ""PSC_FOOT_DAMAGE"" =  ?, "
                chrTranType = chrTranType _
                    & "  ""PSC_VENDEREVLAUTO"" =  ?,""PSC_FOOT_PRETURN"" = ?" _
                    & " WHERE ""ST_CODE"" =?"
                oledbCmd.CommandText = chrTranType
                oledbCmd.Parameters.Clear()
                ' Prefixing "" turns each DTO value into a string, and a value of Nothing becomes
                ' an empty string. Every parameter is therefore sent as text, and the database
                ' converts it to the column's type.
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_LPONO)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_LPUNO)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_DAMAGE)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_PCLNO)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_LGRNO)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_PURET)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_LINDNO)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_LSINO)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_BARCODE)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_AUTOREFRESH)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_DAYS)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_PSTEXP)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_DLNO1)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_DLNO2)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_DLNO3)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_DLNO4)
                ' The date is turned into a string by GetDateString using the same pattern that
                ' to_date in the SQL expects.
                oledbCmd.Parameters.AddWithValue("?", "" & New ClassDbFunctions().GetDateString(.PSD_STDATE, "dd/MM/yyyy"))
                oledbCmd.Parameters.AddWithValue("?", "" & New ClassDbFunctions().GetDateString(.PSD_CUTOFFDT, "dd/MM/yyyy"))
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_EXPBATCH)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_CESS)
                oledbCmd.Parameters.AddWithValue("?", "" & New ClassDbFunctions().GetDateString(.PSD_DLDATE, "dd/MM/yyyy"))
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_A_VALUE)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_B_VALUE)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_C_VALUE)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_AGE1)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_AGE2)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_AGE3)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_AGE4)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_FOOT_DAMAGE)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_VENDEREVLAUTO)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_FOOT_PRETURN)
                ' If no PSTPARAM row has this ST_CODE, the UPDATE affects zero rows without
                ' raising an error, and the method still goes on to commit and return True.
                oledbCmd.Parameters.AddWithValue("?", "" & stcode)
                oledbCmd.ExecuteNonQuery()

                ' The second statement reuses the same command and transaction. Parameters.Clear
                ' is required because the 32 values from the previous statement would otherwise
                ' bind ahead of these four.
                chrTranType = "  UPDATE HOSPITAL SET HON_INVENTORYDECIMAL =?,HOC_DEFLTDTINFIND = ?,HOC_TINNUMBER = ? WHERE HO_CODE =?"
                oledbCmd.CommandText = chrTranType
                oledbCmd.Parameters.Clear()
                oledbCmd.Parameters.AddWithValue("?", "" & .HON_INVENTORYDECIMAL)
                oledbCmd.Parameters.AddWithValue("?", "" & .HOC_DEFLTDTINFIND)
                oledbCmd.Parameters.AddWithValue("?", "" & .HOC_TINNUMBER)
                ' hocode is trimmed before binding, while stcode is not. If hocode is Nothing,
                ' Trim throws, and the Catch rolls back the PSTPARAM update already made.
                oledbCmd.Parameters.AddWithValue("?", hocode.Trim)
                oledbCmd.ExecuteNonQuery()

            End With
            ' The audit insert lists 16 columns against 16 values, and only 7 of them come from
            ' markers. Apc_After is built in SQL with ||, so stcode "S1" is stored as 'Common
            ' Parameter Store S1'. The remaining markers fill Us_Code, Created_Us_Code,
            ' Apc_Mhcode, Apc_Machine, Apc_Osuser and Apc_Modulefrom in that order.
            chrTranType = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
            chrTranType = chrTranType & "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, "
            chrTranType = chrTranType & "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) "
            chrTranType = chrTranType & "Values ('PS',Sysdate,Null,Sysdate,'Parameter Setting', "
            chrTranType = chrTranType & "Null, "
            chrTranType = chrTranType & "'M', "
            chrTranType = chrTranType & "'Common Parameter Store ' || ?, "
            chrTranType = chrTranType & "Null, "
            chrTranType = chrTranType & "?, "
            chrTranType = chrTranType & "'Parameter Setting', "
            chrTranType = chrTranType & "?, "
            chrTranType = chrTranType & "?, "
            chrTranType = chrTranType & "?, "
            chrTranType = chrTranType & "?, "
            chrTranType = chrTranType & "?) "
            oledbCmd.CommandText = chrTranType
            oledbCmd.Parameters.Clear()
            oledbCmd.Parameters.AddWithValue("?", "" & stcode)
            ' The session user code is bound twice, once for Us_Code and once for Created_Us_Code.
            ' A missing session item becomes an empty string through the "" prefix.
            oledbCmd.Parameters.AddWithValue("?", "" & Current.Session.Item("UserCode"))
            oledbCmd.Parameters.AddWithValue("?", "" & Current.Session.Item("UserCode"))
            ' Apc_Mhcode takes HoCode from the session, not the hocode argument passed to the
            ' method.
            oledbCmd.Parameters.AddWithValue("?", "" & Current.Session.Item("HoCode"))
            ' MachineName and UserName describe the server process running this code, not the
            ' browser client.
            oledbCmd.Parameters.AddWithValue("?", System.Environment.MachineName)
            oledbCmd.Parameters.AddWithValue("?", System.Environment.UserName)
            ' Records the executing assembly's version as four dot-separated numbers, for example
            ' 1.0.0.0.
            oledbCmd.Parameters.AddWithValue("?", Assembly.GetExecutingAssembly().GetName().Version.ToString(4))
            oledbCmd.ExecuteNonQuery()

            ' Commit happens only after the two updates and the audit insert have all succeeded.
            oledbTrn.Commit()
            oledbConn.Close()
            Return True
        Catch ex As Exception
            ' oledbTrn is still Nothing if the failure happened before BeginTransaction, for
            ' example when the connection cannot be opened, so Rollback is skipped in that case.
            If oledbTrn IsNot Nothing Then oledbTrn.Rollback()
            ' The log entry combines the class and method names, the exception message and the
            ' request's RawUrl, and passes the exception itself as well.
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' CBool("False") evaluates to False, so callers see the same result for any failure.
            Return CBool("False")
        Finally
            ' The Finally block runs on both success and failure, and disposing the connection
            ' closes it if the Catch path left it open.
            oledbCmd.Dispose()
            oledbConn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Writes the GRN and purchase settings to the PSTPARAM row for stcode, writes HOD_MINDATE to
    ''' the HOSPITAL row for hocode, and logs the change, all in one transaction. It returns True
    ''' only after the commit.
    ''' </summary>
    Public Function SaveGrnParameters(ByVal storeParameter As StoreParameterDto, ByVal stcode As String, ByVal hocode As String) As Boolean
        Dim oledbTrn As OleDbTransaction = Nothing
        Dim appset As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim oledbCmd As New OleDbCommand
        Dim chrTranType As String = ""
        Try
            oledbConn.ConnectionString = appset.GetConnectionString()
            oledbConn.Open()
            oledbCmd.Connection = oledbConn
            oledbTrn = oledbConn.BeginTransaction
            oledbCmd.Transaction = oledbTrn

            With storeParameter
                chrTranType = "  UPDATE ""PSTPARAM"" SET ""PSC_FOOT_GRN"" = ?, ""PSC_FOOT_PURCHASE"" = ?,  "
                ' A quoted identifier is split across the line continuation here: the trailing """
                ' opens the quote and the next piece starts with PSC_CREDITTYPE_GRN"". The SQL
                ' therefore reads "PSC_CREDITTYPE_GRN" as a single quoted name, so edit both
                ' pieces together.
                chrTranType = chrTranType & "  ""PSC_CASHTYPE_GRN"" = ?, """ _
                            & "PSC_CREDITTYPE_GRN"" = ?, ""PSC_AMTREQ"" =  ?, "
                chrTranType = chrTranType & "  ""PSN_PURCHDAYS"" =  ?, """ _
                            & "PSN_GRN_NETROUND"" = ?,  ""PSN_GRNQTYDECIMAL"" = ?, "
                chrTranType = chrTranType & "  ""PSC_SUPP_ITEM"" =?,""PSC_UPDATE_GRNRATE"" = ?,""PSC_BARCODEQTY_IN_NUMBERS"" =?," _
                    & "  ""PSC_PURAPPROVALFORPOST"" =?" _
                    & ",PSC_PURCHDESPATCH =?,""PSC_GRNNONSTOCKABLE"" = ?,""PSC_FREEQTYCHK"" =?,"
                chrTranType = chrTranType & "  ""PSN_EXPGRACE"" =?,PSC_STOCKAFTERAPPROVAL=?, "
                chrTranType = chrTranType & "Psc_PratebasedonMargin = ?, "
                chrTranType = chrTranType & " PSC_WorkOrderItem = ? "
                chrTranType = chrTranType & " WHERE ""ST_CODE"" =?"
                oledbCmd.CommandText = chrTranType
                oledbCmd.Parameters.Clear()
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_FOOT_GRN)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_FOOT_PURCHASE)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_CASHTYPE_GRN)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_CREDITTYPE_GRN)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_AMTREQ)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_PURCHDAYS)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_GRN_NETROUND)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_GRNQTYDECIMAL)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_SUPP_ITEM)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_UPDATE_GRNRATE)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_BARCODEQTY_IN_NUMBERS)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_PURAPPROVALFORPOST)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_PURCHDESPATCH)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_GRNNONSTOCKABLE)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_FREEQTYCHK)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_EXPGRACE)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_STOCKAFTERAPPROVAL)
                oledbCmd.Parameters.AddWithValue("?", "" & .Psc_PratebasedonMargin)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_WorkOrderItem)
                oledbCmd.Parameters.AddWithValue("?", "" & stcode)
                oledbCmd.ExecuteNonQuery()

                ' HOD_MINDATE is sent as a dd/MM/yyyy string and parsed by to_date, in the same
                ' way as the dates in the common-parameter save.
                chrTranType = "  UPDATE HOSPITAL SET HOD_MINDATE = to_date(?,'dd/mm/yyyy') WHERE HO_CODE =?"
                oledbCmd.CommandText = chrTranType
                ' Clearing removes the 20 GRN values before the two values for this statement are
                ' bound.
                oledbCmd.Parameters.Clear()
                oledbCmd.Parameters.AddWithValue("?", "" & New ClassDbFunctions().GetDateString(.HOD_MINDATE, "dd/MM/yyyy"))
                oledbCmd.Parameters.AddWithValue("?", hocode.Trim)
                oledbCmd.ExecuteNonQuery()
            End With

            ' This audit insert has the same shape as the one in SaveStoreCommonParameters. Only
            ' the Apc_After prefix differs ('Grn Parameter Store '), which separates GRN saves
            ' from the other two groups in Applog.
            chrTranType = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
            chrTranType = chrTranType & "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, "
            chrTranType = chrTranType & "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) "
            chrTranType = chrTranType & "Values ('PS',Sysdate,Null,Sysdate,'Parameter Setting', "
            chrTranType = chrTranType & "Null, "
            chrTranType = chrTranType & "'M', "
            chrTranType = chrTranType & "'Grn Parameter Store ' || ?, "
            chrTranType = chrTranType & "Null, "
            chrTranType = chrTranType & "?, "
            chrTranType = chrTranType & "'Parameter Setting', "
            chrTranType = chrTranType & "?, "
            chrTranType = chrTranType & "?, "
            chrTranType = chrTranType & "?, "
            chrTranType = chrTranType & "?, "
            chrTranType = chrTranType & "?) "
            oledbCmd.CommandText = chrTranType
            oledbCmd.Parameters.Clear()
            oledbCmd.Parameters.AddWithValue("?", "" & stcode)
            oledbCmd.Parameters.AddWithValue("?", "" & Current.Session.Item("UserCode"))
            oledbCmd.Parameters.AddWithValue("?", "" & Current.Session.Item("UserCode"))
            oledbCmd.Parameters.AddWithValue("?", "" & Current.Session.Item("HoCode"))
            oledbCmd.Parameters.AddWithValue("?", System.Environment.MachineName)
            oledbCmd.Parameters.AddWithValue("?", System.Environment.UserName)
            oledbCmd.Parameters.AddWithValue("?", Assembly.GetExecutingAssembly().GetName().Version.ToString(4))
            oledbCmd.ExecuteNonQuery()

            oledbTrn.Commit()
            oledbConn.Close()
            Return True
        Catch ex As Exception
            ' Rolls back both updates if any statement fails, so PSTPARAM and HOSPITAL are never
            ' left half-saved.
            If oledbTrn IsNot Nothing Then oledbTrn.Rollback()
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return CBool("False")
        Finally
            oledbCmd.Dispose()
            oledbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes the purchase-order settings to the PSTPARAM row for stcode and logs the change.
    ''' Unlike the other two methods, it takes no hocode and does not touch HOSPITAL.
    ''' </summary>
    Public Function SavePOParameters(ByVal storeParameter As StoreParameterDto, ByVal stcode As String) As Boolean
        Dim oledbTrn As OleDbTransaction = Nothing
        Dim appset As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim oledbCmd As New OleDbCommand
        Dim chrTranType As String = ""
        Try
            oledbConn.ConnectionString = appset.GetConnectionString()
            oledbConn.Open()
            oledbCmd.Connection = oledbConn
            oledbTrn = oledbConn.BeginTransaction
            oledbCmd.Transaction = oledbTrn

            With storeParameter
                chrTranType = "  UPDATE ""PSTPARAM"" SET ""PSC_PO_REQAUTH"" = ?,""PSC_PO_BULKGENERATION"" = ?,""PSC_MS_POGEN"" =?,""PSC_POGENERATION"" =? , "
                chrTranType = chrTranType & "  ""PSC_FOOTER_PORDER"" = ?,""PSC_FOOT_PORDER"" = ?,""PST_REMARKS_ORDER"" =?,""PSC_PORDER_APPROVEDBY"" = ?, "
                chrTranType = chrTranType & "  ""PSC_PO_APPROVAL"" =?,""PSC_POQTYCHECK"" =?,""PSN_PURISSDAYS"" = ?," _
                    & "   PSC_ADD1=?,PSC_ADD2=?,PSC_ADD3=?,PSC_ADD4=?, "
                chrTranType = chrTranType _
                    & "  ""PSN_POVALIDITYDAYS"" = ?,""PSN_POEXPDAY"" = ?,PSC_PAYMENTTERMMANDAT = ? " _
                    & "WHERE ""ST_CODE"" =?"
                oledbCmd.CommandText = chrTranType
                oledbCmd.Parameters.Clear()
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_PO_REQAUTH)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_PO_BULKGENERATION)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_MS_POGEN)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_POGENERATION)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_FOOTER_PORDER)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_FOOT_PORDER)
                oledbCmd.Parameters.AddWithValue("?", "" & .PST_REMARKS_ORDER)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_PORDER_APPROVEDBY)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_PO_APPROVAL)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSC_POQTYCHECK)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_PURISSDAYS)
                ' Binding is by position only. PSN_ADDRESS1 to PSN_ADDRESS4 fill the PSC_ADD1 to
                ' PSC_ADD4 columns because they are added at those marker positions.
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_ADDRESS1)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_ADDRESS2)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_ADDRESS3)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_ADDRESS4)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_POVALIDITYDAYS)
                oledbCmd.Parameters.AddWithValue("?", "" & .PSN_POEXPDAY)
                ' PaymentTermsMandatoryinPO fills PSC_PAYMENTTERMMANDAT, the last SET column
                ' before the WHERE marker.
                oledbCmd.Parameters.AddWithValue("?", "" & .PaymentTermsMandatoryinPO)
                oledbCmd.Parameters.AddWithValue("?", "" & stcode)
                oledbCmd.ExecuteNonQuery()

            End With
            chrTranType = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
            chrTranType = chrTranType & "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, "
            chrTranType = chrTranType & "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) "
            chrTranType = chrTranType & "Values ('PS',Sysdate,Null,Sysdate,'Parameter Setting', "
            chrTranType = chrTranType & "Null, "
            chrTranType = chrTranType & "'M', "
            ' The 'PO Parameter Store ' prefix plus stcode marks this audit row as a
            ' purchase-order settings change.
            chrTranType = chrTranType & "'PO Parameter Store ' || ?, "
            chrTranType = chrTranType & "Null, "
            chrTranType = chrTranType & "?, "
            chrTranType = chrTranType & "'Parameter Setting', "
            chrTranType = chrTranType & "?, "
            chrTranType = chrTranType & "?, "
            chrTranType = chrTranType & "?, "
            chrTranType = chrTranType & "?, "
            chrTranType = chrTranType & "?) "
            oledbCmd.CommandText = chrTranType
            oledbCmd.Parameters.Clear()
            oledbCmd.Parameters.AddWithValue("?", "" & stcode)
            oledbCmd.Parameters.AddWithValue("?", "" & Current.Session.Item("UserCode"))
            oledbCmd.Parameters.AddWithValue("?", "" & Current.Session.Item("UserCode"))
            oledbCmd.Parameters.AddWithValue("?", "" & Current.Session.Item("HoCode"))
            oledbCmd.Parameters.AddWithValue("?", System.Environment.MachineName)
            oledbCmd.Parameters.AddWithValue("?", System.Environment.UserName)
            oledbCmd.Parameters.AddWithValue("?", Assembly.GetExecutingAssembly().GetName().Version.ToString(4))
            oledbCmd.ExecuteNonQuery()

            ' The single update and the audit row commit together, so a failed audit insert also
            ' undoes the settings change.
            oledbTrn.Commit()
            oledbConn.Close()
            Return True
        Catch ex As Exception
            ' Rollback runs only when the transaction was started, as in the other two methods.
            If oledbTrn IsNot Nothing Then oledbTrn.Rollback()
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return CBool("False")
        Finally
            ' The command and connection are disposed whether the save succeeded or failed.
            oledbCmd.Dispose()
            oledbConn.Dispose()
        End Try
    End Function

#End Region

End Class
