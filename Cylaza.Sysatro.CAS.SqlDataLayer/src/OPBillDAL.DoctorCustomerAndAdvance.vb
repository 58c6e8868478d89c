' Reads lookup data for outpatient billing through OleDb: active doctors, customers of the current
' hospital, a patient's advances, the advance total on one bill, the HON_FMONTH value and a serial
' from gen_OPSLNO. Each method opens its own connection from AppSettings.GetConnectionString,
' builds the SQL as text, loads the result and disposes the command and connection in Finally.
' GetDoctor and GetCustomer read the hospital code from the session key "HoCode", so they need a
' live web request. On any exception the error is logged with SaveTextToFile and Nothing is
' returned, so callers must test the result before use.
Imports System.Web
Imports System.Data
Imports CoreFrameWork.OP
Imports System.Data.OleDb
Imports CoreFrameWork.ServiceClass

Partial Public Class OPBillDAL

#Region "Fetch Data"

    ''' <summary>
    ''' Lists DO_CODE and DOC_NAME of doctors with DOC_STATUS 'Y'. Sql is appended as written after
    ''' the WHERE conditions and before ORDER BY, so it must be empty or begin with an AND clause.
    ''' </summary>
    Public Function GetDoctor(ByVal Sql As String) As DataTable

        Dim oAppSett As New AppSettings
        Dim cmdCounterDetails As New OleDb.OleDbCommand
        Dim cnCounterDetails As New OleDb.OleDbConnection
        Dim sQLSelectCmd As String = ""
        Dim dtCounterDetails As New DataTable

        Try

            cnCounterDetails.ConnectionString = oAppSett.GetConnectionString
            cnCounterDetails.Open()
            cmdCounterDetails.Connection = cnCounterDetails
            Dim DocMulti As Object

            sQLSelectCmd = "Select Hoc_Centralhospital From Hospital"

            cmdCounterDetails.CommandText = sQLSelectCmd

            ' Convert.ToString turns a null column or a missing row into an empty string. Any
            ' value other than "Y" selects the single-table query.
            DocMulti = Convert.ToString(cmdCounterDetails.ExecuteScalar)

            sQLSelectCmd = " SELECT  DOCTOR.DO_CODE, " & _
                           " DOCTOR.DOC_NAME    "
            sQLSelectCmd &= "  FROM DOCTOR "
            ' DOCTOR_MULTI is added to FROM here and joined in the block below. Both tests use the
            ' same flag, so they must change together, or the two tables are read without a join.
            If DocMulti = "Y" Then
                sQLSelectCmd &= ",DOCTOR_MULTI"
            End If

            sQLSelectCmd &= " WHERE DOCTOR.DOC_STATUS = 'Y' "

            If DocMulti = "Y" Then

                ''****** DocMulti is New OPTION added in HOSPITAL  . Prgm will run according to this option ******
                If HttpContext.Current.Session.Item("HoCode").ToString.Trim.Length > 0 Then
                    ' A null DOCTOR_MULTI.DOC_STATUS counts as active.
                    sQLSelectCmd &= " AND DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE AND DOCTOR_MULTI.MH_CODE='" & HttpContext.Current.Session.Item("HoCode").ToString() & "' AND NVL(DOCTOR_MULTI.DOC_STATUS,'Y')='Y'"
                Else
                    ' With no hospital code in the session, the code is taken from HOSPITAL. The
                    ' scalar subquery needs that table to hold one row.
                    sQLSelectCmd &= " AND DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE AND DOCTOR_MULTI.MH_CODE=(SELECT HO_CODE FROM HOSPITAL) AND NVL(DOCTOR_MULTI.DOC_STATUS,'Y')='Y'"
                End If
            End If

            sQLSelectCmd &= Sql

            ' Rows are sorted by DOC_ORDER, and doctors with the same order value are sorted by
            ' name.
            sQLSelectCmd &= "  ORDER BY DOCTOR.DOC_ORDER     ASC, " & _
                             " DOCTOR.DOC_NAME    ASC   "

            cmdCounterDetails.CommandText = sQLSelectCmd


            Using drCounterDetails As OleDb.OleDbDataReader = cmdCounterDetails.ExecuteReader
                dtCounterDetails.Load(drCounterDetails)
            End Using

            GetDoctor = dtCounterDetails

        Catch ex As Exception

            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmdCounterDetails.Dispose()
            cnCounterDetails.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists active customers that also have an active CUSTOMER_MULTI row for the session hospital,
    ''' with CUC_BLACKLISTED shown as 'N' when null. Sql is appended before ORDER BY, as in
    ''' GetDoctor.
    ''' </summary>
    Public Function GetCustomer(ByVal Sql As String) As DataTable

        Dim oAppSett As New AppSettings
        Dim cmdCounterDetails As New OleDb.OleDbCommand
        Dim cnCounterDetails As New OleDb.OleDbConnection
        Dim sQLSelectCmd As String = ""
        Dim dtCounterDetails As New DataTable

        Try

            cnCounterDetails.ConnectionString = oAppSett.GetConnectionString
            cnCounterDetails.Open()
            cmdCounterDetails.Connection = cnCounterDetails

            sQLSelectCmd = " SELECT  CUSTOMER.CU_CODE , " & _
                           "  CUSTOMER.CUC_NAME,nvl(CUSTOMER_MULTI.CUC_BLACKLISTED,'N') CUC_BLACKLISTED   "
            sQLSelectCmd &= " FROM CUSTOMER,CUSTOMER_MULTI  WHERE  CUSTOMER.CUC_STATUS = 'Y'     "
            sQLSelectCmd &= " AND  CUSTOMER.CU_CODE=CUSTOMER_MULTI.CU_CODE and CUSTOMER_MULTI.CUC_STATUS='Y'    "


            ' Joining the session object with & gives empty text when the key is missing, so this
            ' line does not throw as GetDoctor does.
            sQLSelectCmd &= " AND  CUSTOMER_MULTI.MH_CODE='" & HttpContext.Current.Session.Item("HoCode") & "'   "

            sQLSelectCmd &= Sql

            sQLSelectCmd &= "  ORDER BY CUSTOMER.CUC_NAME    ASC   "

            cmdCounterDetails.CommandText = sQLSelectCmd


            Using drCounterDetails As OleDb.OleDbDataReader = cmdCounterDetails.ExecuteReader
                dtCounterDetails.Load(drCounterDetails)
            End Using

            GetCustomer = dtCounterDetails

        Catch ex As Exception

            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmdCounterDetails.Dispose()
            cnCounterDetails.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one of two row shapes. With no opcslno it lists the patient's uncancelled advances
    ''' that still have a balance. With opcslno it lists the advances already applied to that bill.
    ''' sFrom picks the module flag: "OP", "IP", "OT", "BL", "PH" or "OPR".
    ''' </summary>
    Public Function GetAdvance(ByVal ptno As String, ByVal mhcode As String, ByVal sFrom As String, Optional ByVal opcslno As String = "", Optional ByVal dtFrom As Date = Nothing, Optional ByVal ipNo As String = "", Optional ByVal allAdvance As Boolean = False, Optional ByVal ApproxStartDate As Date = Nothing) As DataTable

        Dim oAppSett As New AppSettings
        Dim cmdCounterDetails As New OleDb.OleDbCommand
        Dim cnCounterDetails As New OleDb.OleDbConnection
        Dim sQLSelectCmd As String = ""
        Dim dtCounterDetails As New DataTable

        Try

            cnCounterDetails.ConnectionString = oAppSett.GetConnectionString
            cnCounterDetails.Open()
            cmdCounterDetails.Connection = cnCounterDetails
            ' Quotes are doubled because each of these values is placed inside a SQL string
            ' literal.
            ptno = Replace(ptno, "'", "''")
            mhcode = Replace(mhcode, "'", "''")
            opcslno = Replace(opcslno, "'", "''")
            ipNo = Replace(ipNo, "'", "''")
            If opcslno = "" Then
                sQLSelectCmd = "Select Opadvance.Pt_No,Nvl(Opadvance.Arn_Amount,0) Arn_Amount,Opadvance.Arc_Type,Opadvance.Arc_Description, "
                sQLSelectCmd &= "Opadvance.Ar_No,Opadvance.Arc_Finyear,Opadvance.Ard_Date,Opadvance.Ar_Slno,Opadvance.Arc_Cancel, "
                ' Arn_Settledamt is settled plus refunded, and Balance is the amount minus both.
                ' Amount 5000, settled 3000 and refund 500 give 3500 and 1500.
                sQLSelectCmd &= "Opadvance.Us_Code,(Nvl(Ard_Settled,0) + Nvl(Arn_Refund,0)) Arn_Settledamt,0 Billamt,0 Billamt1,"
                sQLSelectCmd &= "Nvl(Arn_Refund,0) Ard_Refund,'' Opc_Cacr,(Nvl(Opadvance.Arn_Amount,0) - (Nvl(Ard_Settled,0) + "
                sQLSelectCmd &= "Nvl(Arn_Refund,0))) Balance,0 Settled,'Yes' Ind,Null Dmc_Slno,NVL(ARN_CASH,0) ARN_CASH,NVL(ARN_CHEQUE,0) ARN_CHEQUE,NVL(ARN_CARD,0) ARN_CARD,Nvl(Opc_Other,'N') Opc_Other "
                sQLSelectCmd &= "From Opadvance "
                ' When ptno is '0', the condition compares Ar_Slno with an empty literal instead
                ' of Pt_No with the patient number. For any other value it reduces to Pt_No =
                ' ptno.
                sQLSelectCmd &= "Where (Decode(Nvl('" & ptno & "','0'),'0',Opadvance.Ar_Slno,Opadvance.Pt_No) = Decode(Nvl('" & ptno & "','0'),'0','','" & ptno & "')) "
                sQLSelectCmd &= "And (Nvl(Opadvance.Arc_Cancel,'N')='N') "
                ' This keeps only advances whose Balance above is greater than zero.
                sQLSelectCmd &= "And Arn_Amount > (Nvl(Ard_Settled, 0) + Nvl(Arn_Refund, 0)) And Mh_Code = '" & mhcode & "' "
                If sFrom = "OP" Then
                    sQLSelectCmd &= " And Nvl(Opc_Op,'N') = 'Y' "
                ElseIf sFrom = "IP" Or sFrom = "OT" Then
                    ' allAdvance True skips the module flag for IP and OT, but the date limits
                    ' below still apply.
                    If allAdvance = False Then
                        If sFrom = "IP" Then
                            sQLSelectCmd &= " And Nvl(Opc_Ip,'N') = 'Y' "
                            If ipNo <> "" Then
                                sQLSelectCmd &= " And Ip_No = '" & ipNo & "' "
                            End If
                        ElseIf sFrom = "OT" Then
                            ' OT accepts advances flagged Other, or IP advances limited to ipNo
                            ' when one is given. The brackets opened here close at the line after
                            ' the inner If.
                            sQLSelectCmd &= " And (Nvl(Opc_Other,'N') = 'Y' Or (Nvl(Opc_Ip,'N') = 'Y' "
                            If ipNo <> "" Then
                                sQLSelectCmd &= " And Ip_No = '" & ipNo & "' "
                            End If
                            sQLSelectCmd &= " )) "
                        End If
                    End If

                    ' An unset Date parameter equals Nothing, so the limit is added only when a
                    ' date was passed. The invariant culture keeps the text in the dd/MM/yyyy form
                    ' that the To_Date mask expects.
                    If ApproxStartDate <> Nothing Then
                        sQLSelectCmd &= " And Ard_Date >= To_Date('" & ApproxStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')"
                    End If

                    If dtFrom <> Nothing Then
                        ' The upper bound is 23:59:59, so advances from any time on the dtFrom day
                        ' are included.
                        sQLSelectCmd &= " And Ard_Date <= To_Date('" & dtFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')"
                    End If
                ElseIf sFrom = "BL" Then
                    sQLSelectCmd &= " And Nvl(Opc_Bill,'N') = 'Y' "
                ElseIf sFrom = "PH" Then
                    sQLSelectCmd &= " And Nvl(Opc_Pharm,'N') = 'Y' "
                ElseIf sFrom = "OPR" Then
                    sQLSelectCmd &= " And Nvl(Opc_Op,'N') = 'Y' "
                End If
                ' Every sFrom other than OT, including an unknown code, leaves out advances
                ' flagged Other.
                If sFrom <> "OT" Then
                    sQLSelectCmd &= "And Nvl(Opc_Other,'N') = 'N'"
                End If
                sQLSelectCmd &= " Order By Opadvance.Ar_No "
            Else
                ' Balance adds back what this bill took, so that share counts as still available
                ' to it. Amount 5000, settled 3000 of which this bill 1000, and refund 0 give
                ' Arn_Settledamt 2000, Balance 3000 and Settled 1000. This shape has no balance
                ' filter and no date filter, has an unnamed Nvl(Ard_Settled,0) column and lacks
                ' the ARN_CASH, ARN_CHEQUE and ARN_CARD columns.
                sQLSelectCmd = "Select Opadvance.Pt_No , Nvl(Opadvance.Arn_Amount,0) Arn_Amount, Opadvance.Arc_Type , Opadvance.Arc_Description , Opadvance.Ar_No, Opadvance.Arc_Finyear, Opadvance.Ard_Date , Opadvance.Ar_Slno , Opadvance.Arc_Cancel , Opadvance.Us_Code ,Nvl(Ard_Settled,0), ((Nvl(Ard_Settled,0) - Nvl(Oac_Amount,0))+ Nvl(Arn_Refund,0)) Arn_Settledamt, 0.00 Billamt, 0.00 Billamt1, Nvl(Arn_Refund,0) Ard_Refund, ' ' Opc_Cacr, (Nvl(Opadvance.Arn_Amount,0) + Nvl(Oac_Amount,0) - (Nvl(Ard_Settled,0) + Nvl(Arn_Refund,0))) Balance,Nvl(Oac_Amount,0) Settled, Opbilladv.Opc_Slno As Dmc_Slno,Nvl(Opc_Other,'N') Opc_Other From Opbilladv,Opadvance Where ( Decode(Nvl('" & ptno & "','0'),'0',Opadvance.Ar_Slno,Opadvance.Pt_No)= Decode(Nvl('" & ptno & "','0'),'0','','" & ptno & "')) And (Nvl(Opadvance.Arc_Cancel,'N') ='N') And Mh_Code = '" & mhcode & "' And Opadvance.Ar_Slno =Opbilladv.Ar_Slno  And Opc_Slno='" & opcslno & "' "
                If sFrom = "OP" Then
                    sQLSelectCmd &= " And Nvl(Opc_Op,'N') = 'Y' And Opbilladv.Oac_Module = 'OPC' "
                ElseIf sFrom = "IP" Then
                    ' For IP the match uses the module code alone, with no Opc_Ip flag. OT adds no
                    ' condition in this branch.
                    sQLSelectCmd &= " And Opbilladv.Oac_Module = 'IPC' "
                ElseIf sFrom = "BL" Then
                    sQLSelectCmd &= " And Nvl(Opc_Bill,'N') = 'Y' And Opbilladv.Oac_Module = 'BIL' "
                ElseIf sFrom = "PH" Then
                    sQLSelectCmd &= " And Nvl(Opc_Pharm,'N') = 'Y' And Opbilladv.Oac_Module = 'PBL' "
                ElseIf sFrom = "OPR" Then
                    sQLSelectCmd &= " And Nvl(Opc_Op,'N') = 'Y' And Opbilladv.Oac_Module = 'OPR' "
                End If
                sQLSelectCmd &= "Order By Opadvance.Ar_No"
            End If


            cmdCounterDetails.CommandText = sQLSelectCmd


            Using drCounterDetails As OleDb.OleDbDataReader = cmdCounterDetails.ExecuteReader
                dtCounterDetails.Load(drCounterDetails)

            End Using

            GetAdvance = dtCounterDetails

        Catch ex As Exception

            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmdCounterDetails.Dispose()
            cnCounterDetails.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns OPN_ADVANCE for the bill with this serial and hospital code, shown as 0 when null.
    ''' The table is empty when no such bill exists.
    ''' </summary>
    Public Function GetAdvancesettled(ByVal opcslno As String, ByVal mhcode As String) As DataTable

        Dim oAppSett As New AppSettings
        Dim cmdCounterDetails As New OleDb.OleDbCommand
        Dim cnCounterDetails As New OleDb.OleDbConnection
        Dim sQLSelectCmd As String = ""
        Dim dtCounterDetails As New DataTable

        Try

            cnCounterDetails.ConnectionString = oAppSett.GetConnectionString
            cnCounterDetails.Open()
            cmdCounterDetails.Connection = cnCounterDetails
            opcslno = Replace(opcslno, "'", "''")
            mhcode = Replace(mhcode, "'", "''")


            sQLSelectCmd = " SELECT  NVL(OPN_ADVANCE,0) OPN_ADVANCE from opbillmast where opc_slno='" & opcslno & "' and MH_CODE='" & mhcode & "' "


            cmdCounterDetails.CommandText = sQLSelectCmd


            Using drCounterDetails As OleDb.OleDbDataReader = cmdCounterDetails.ExecuteReader
                dtCounterDetails.Load(drCounterDetails)
            End Using

            GetAdvancesettled = dtCounterDetails

        Catch ex As Exception

            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmdCounterDetails.Dispose()
            cnCounterDetails.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns HON_FMONTH from the hospital row.
    ''' </summary>
    Public Function GetHON_FMONTH() As Integer

        Dim oAppSett As New AppSettings
        Dim cmdCounterDetails As New OleDb.OleDbCommand
        Dim cnCounterDetails As New OleDb.OleDbConnection
        Dim sQLSelectCmd As String = ""
        Dim FMONTH As Integer = 0

        Try

            cnCounterDetails.ConnectionString = oAppSett.GetConnectionString
            cnCounterDetails.Open()
            cmdCounterDetails.Connection = cnCounterDetails

            sQLSelectCmd = " select HON_FMONTH from hospital "

            cmdCounterDetails.CommandText = sQLSelectCmd
            ' With no row, CInt of Nothing gives 0. A null column makes CInt throw, and the catch
            ' then returns Nothing, which is 0 for Integer. A result of 0 can therefore mean a
            ' missing row, a null value or a failure.
            FMONTH = CInt(cmdCounterDetails.ExecuteScalar)

            GetHON_FMONTH = FMONTH

        Catch ex As Exception

            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Return Nothing in an Integer function returns 0.
            Return Nothing

        Finally
            cmdCounterDetails.Dispose()
            cnCounterDetails.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the text that the database function gen_OPSLNO gives for this financial year and
    ''' hospital code, selected from DUAL.
    ''' </summary>
    Public Function GetOPCSlNo(ByVal finyear As String, ByVal HoCode As String) As String

        Dim oAppSett As New AppSettings
        Dim cmdCounterDetails As New OleDb.OleDbCommand
        Dim cnCounterDetails As New OleDb.OleDbConnection
        Dim sQLSelectCmd As String = ""
        Dim Slno As String = ""

        Try

            cnCounterDetails.ConnectionString = oAppSett.GetConnectionString
            cnCounterDetails.Open()
            cmdCounterDetails.Connection = cnCounterDetails
            finyear = Replace(finyear, "'", "''")
            HoCode = Replace(HoCode, "'", "''")

            sQLSelectCmd = "Select gen_OPSLNO('" & finyear & "','" & HoCode & "') from dual"

            cmdCounterDetails.CommandText = sQLSelectCmd
            ' CStr throws on a null result, so a null from gen_OPSLNO ends in the catch and
            ' Nothing is returned.
            Slno = CStr(cmdCounterDetails.ExecuteScalar)

            GetOPCSlNo = Slno

        Catch ex As Exception

            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmdCounterDetails.Dispose()
            cnCounterDetails.Dispose()
        End Try

    End Function

#End Region

End Class
