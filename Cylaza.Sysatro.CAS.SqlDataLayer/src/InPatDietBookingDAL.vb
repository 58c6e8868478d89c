' Reads and writes diet bookings in an Oracle database through OleDb. A booking is a master row in
' DIETBOOKINGMAST keyed by DB_SLNO, with item rows in DIETBOOKINGDETL keyed by DB_SLNO and
' DBN_ORDER; status rows go in SPECIALDIET. Each public method opens its own connection from
' AppSettings.GetConnectionString and builds SQL text, with quoted values passed through SqlText
' or SqlTextList. It disposes the command and connection in Finally. Writers run their statements
' in one transaction, roll back after logging and report failure. Readers return Nothing on
' failure. Hospital, user and outlet codes come from the ASP.NET session.
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Holds no fields, so every call starts from its arguments, the session and the database alone.
''' Two calls never share a connection or a transaction, even when one method calls another.
''' </summary>
Public Class InPatDietBookingDAL
#Region "Public Methods"
    ''' <summary>
    ''' DietType Search List
    ''' </summary>
    ''' <param name="StrDietDesc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDietTypeList(Optional ByVal StrDietDesc As String = "", Optional ByVal CsCode As String = "") As DataTable
        ' Returns up to 50 active diet types with their calories. The join to DIETCOMP lets CsCode
        ' restrict them to one supply time, and each filter is skipped when its argument is empty.
        ' With no DISTINCT, a diet type listed in several DIETCOMP rows appears once per row.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable

        Try
            ' The connection string is fetched on every call, and the connection is opened here.
            ' The Dispose calls in Finally close it again whether the query succeeds or throws.
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            ' The inner SELECT does the sorting and the outer one applies rownum, so the 50 rows
            ' kept are the first 50 by description. If rownum were tested inside the inner query,
            ' Oracle would cut the rows before sorting them.
            sqlQueryString = "Select * from ( SELECT"
            sqlQueryString += " diettype.DT_CODE DietCode,"
            sqlQueryString += " diettype.DTC_DESC DietDesc,"
            sqlQueryString += " diettype.DTC_ALIAS DietAlias,"
            sqlQueryString += " DTN_TOTCALORIE DietCalories"
            sqlQueryString += " FROM diettype, dietcomp "
            sqlQueryString += " where dtc_status ='Y'"
            If (StrDietDesc.Length > 0) Then
                ' The search text is upper-cased and matched anywhere in DTC_DESC or DTC_ALIAS.
                ' For example, soft becomes the pattern %SOFT%. Unlike GetDietGroupList, the
                ' columns themselves are not upper-cased here, so a match depends on how the
                ' descriptions are stored.
                sqlQueryString += " AND ((DTC_DESC like '%" + SqlText(StrDietDesc.ToUpper) + "%') or (DTC_ALIAS like '%" + SqlText(StrDietDesc.ToUpper) + "%'))"
            End If
            If (CsCode.Length > 0) Then
                ' Restricts the result to diet types whose DIETCOMP component uses this supply
                ' time code.
                sqlQueryString = sqlQueryString + " AND dietcomp.CS_CODE = '" + SqlText(CsCode) + "'"
            End If
            ' The join condition is appended after the optional filters. Every piece is ANDed, so
            ' the order in which they are added does not change the rows returned.
            sqlQueryString += " and diettype.dt_code = dietcomp.dt_code "
            sqlQueryString += " order by dtC_DESC)"
            sqlQueryString += " where rownum<=50"
            objOleComm.CommandText = sqlQueryString
            ' The reader streams the rows, and DataTable.Load copies them under the aliases given
            ' in the select, such as DietCode and DietDesc. Using closes the reader before the
            ' connection is disposed in Finally.
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            ' The log text carries the class name, method name, exception message and raw URL of
            ' the current request. Every catch block in this class builds the same message, so
            ' HttpContext.Current must be available whenever one of them runs.
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                            Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                        & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                         & " , Exception: " & ex.Message _
                                           & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                           & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table on failure, so they must test for
            ' Nothing before reading rows.
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Gets Supply Time List
    ''' </summary>
    ''' <param name="StrSupplyTime"></param>
    ''' <param name="StrDietCode"></param>
    ''' <param name="StrSupplyCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSupplyTimeList(Optional ByVal StrSupplyTime As String = "", Optional ByVal StrDietCode As String = "", Optional ByVal StrSupplyCode As String = "", Optional ByVal DgCode As String = "") As DataTable
        ' Lists active supply times in one of three ways. With StrDietCode, the list is narrowed
        ' to that diet through DIETCOMP. Otherwise, with DgCode, it is narrowed to the listed diet
        ' groups through DIETCOMP. With neither, it comes from CANSUPPLYTIME alone. StrDietCode
        ' wins when both codes are given. The text and code filters then apply in every branch.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            ' DISTINCT folds the repeats that the DIETCOMP join produces when several components
            ' share one supply time.
            sqlQueryString = "SELECT distinct "
            sqlQueryString += " cansupplytime.CS_CODE SuplyCode,"
            sqlQueryString += " cansupplytime.CSN_TIME SuplyTime,csc_rank,"
            sqlQueryString += " cansupplytime.CSC_DESC SuplyTimDesc"
            If (StrDietCode.Length > 0) Then
                ' Only this branch adds the DietCode column, so the shape of the returned table
                ' depends on the arguments. Callers that read DietCode must pass StrDietCode.
                sqlQueryString += ",dietCOMP.DT_CODE DietCode"
                sqlQueryString = sqlQueryString + " FROM cansupplytime,dietCOMP "
                sqlQueryString = sqlQueryString + " WHERE cansupplytime.CSC_STATUS='Y' "
                sqlQueryString = sqlQueryString + " AND dietCOMP.CS_CODE =  cansupplytime.CS_CODE"
                sqlQueryString = sqlQueryString + " AND dietCOMP.DT_CODE = '" + SqlText(StrDietCode) + "'"

            ElseIf (DgCode.Length > 0) Then
                ' SqlText doubles any quotes first. Each comma then becomes a closing quote, comma
                ' and opening quote, and the quotes written around the IN list complete it: G1,G2
                ' becomes 'G1','G2'. A space after a comma stays inside the next code.
                DgCode = SqlText(DgCode).Replace(",", "','")
                sqlQueryString = sqlQueryString + " FROM cansupplytime,dietCOMP "
                sqlQueryString = sqlQueryString + " WHERE cansupplytime.CSC_STATUS='Y' "
                sqlQueryString = sqlQueryString + " AND dietCOMP.CS_CODE =  cansupplytime.CS_CODE"
                sqlQueryString = sqlQueryString + " AND dietCOMP.DG_CODE in ('" + DgCode + "')"
            Else
                sqlQueryString = sqlQueryString + " FROM cansupplytime"
                sqlQueryString = sqlQueryString + " WHERE cansupplytime.CSC_STATUS='Y' "
            End If

            If (StrSupplyTime.Length > 0) Then
                ' Matches the upper-cased text anywhere in CSC_DESC. This filter and the code
                ' filter below apply in all three branches.
                sqlQueryString = sqlQueryString + " AND cansupplytime.CSC_DESC like '%" + SqlText(StrSupplyTime.ToUpper) + "%'"
            End If

            If (StrSupplyCode.Length > 0) Then
                sqlQueryString = sqlQueryString + " AND cansupplytime.CS_CODE='" + SqlText(StrSupplyCode) + "'"
            End If

            ' A NULL or zero rank becomes 99999 for sorting, so unranked supply times come after
            ' every ranked one. For example, ranks 2, NULL and 1 come out in the order 1, 2, NULL.
            sqlQueryString = sqlQueryString + " order by decode(nvl(csc_rank,0),0,99999,csc_rank) "

            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                           Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                       & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                        & " , Exception: " & ex.Message _
                                          & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                          & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function


    Public Function GetExtraFoodTypeList(Optional ByVal StrFdDesc As String = "", Optional ByVal StrFdCode As String = "", Optional ByVal Dgcode As String = "", Optional ByVal cs_code As String = "") As DataTable

        ' Searches active food items with their four rate columns and returns at most 50, ordered
        ' by description. With a Dgcode list, only items that appear in an active DIETCOMP
        ' component of those groups qualify, optionally limited further to the given supply times.
        ' Without Dgcode, every active food item qualifies.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection

            ' Because of the Trim, a Dgcode made only of spaces takes the plain FOODITEM branch
            ' below.
            If (Dgcode.Trim() <> "") Then
                ' Expands the comma separated groups into a quoted IN list in the same way as
                ' GetSupplyTimeList, so A,B becomes 'A','B' once the outer quotes are added.
                Dgcode = SqlText(Dgcode).Replace(",", "','")

                ' DISTINCT is needed in this branch because one food item can sit in several
                ' components of the chosen groups. The plain branch has no joins and needs none.
                sqlQueryString = "select * from (SELECT distinct "

                sqlQueryString += " FOODITEM.FI_CODE FdCode,"
                sqlQueryString += " FOODITEM.FIC_DESC FdDesc,"
                sqlQueryString += " FOODITEM.FIC_ALIAS FdAlias,"

                sqlQueryString += " FOODITEM.FIC_GENRATE GenRate,"
                sqlQueryString += " FOODITEM.FIC_STAFFRATE StaffRate,"
                sqlQueryString += " FOODITEM.FIC_STAFF2RATE Staff2Rate,"
                sqlQueryString += " FOODITEM.FIC_STAFF3RATE Staff3Rate"

                sqlQueryString += " FROM FOODITEM,Dietcomp,dietcompdetl"
                ' nvl turns a NULL DCC_status into 'N', so components whose status was never set
                ' are left out.
                sqlQueryString += " WHERE FOODITEM.FIC_STATUS = 'Y' and nvl(Dietcomp.DCC_status,'N')='Y' "
                ' Food items are reached through DIETCOMPDETL, which links each component code to
                ' its food item codes.
                sqlQueryString += " and  dietcompdetl.DC_CODE = Dietcomp.DC_CODE"
                sqlQueryString += " and  FOODITEM.FI_CODE = dietcompdetl.FI_CODE"


                If (StrFdDesc.Length > 0) Then
                    sqlQueryString += " AND ((FOODITEM.FIC_DESC like '%" + SqlText(StrFdDesc.ToUpper) + "%') or (FOODITEM.FIC_ALIAS like '%" + SqlText(StrFdDesc.ToUpper) + "%'))"
                End If

                If (StrFdCode.Length > 0) Then
                    sqlQueryString = sqlQueryString + " AND FOODITEM.FI_CODE= '" + SqlText(StrFdCode) + "'"
                End If
                ' The group filter is always added in this branch, using the list Dgcode was
                ' expanded into above.
                sqlQueryString = sqlQueryString + " AND Dietcomp.DG_CODE in('" + Dgcode + "')"
                If (cs_code <> "") Then
                    ' cs_code may hold several codes, quoted or not. For example, S1, 'S2' gives
                    ' the IN list 'S1','S2' through SqlTextList.
                    sqlQueryString = sqlQueryString + " AND  Dietcomp.cs_code in (" + SqlTextList(cs_code) + ")"
                End If

                ' The closing parenthesis ends the sorted inner select, so rownum in the outer
                ' query keeps the first 50 by description.
                sqlQueryString += " ORDER BY FOODITEM.FIC_DESC ASC)"
                sqlQueryString += " where rownum<=50"

                objOleComm.CommandText = sqlQueryString
                Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                    MainTable.Load(drMainData)
                End Using
                Return MainTable
            Else

                ' Returns the same columns with the same 50-row cap as the group branch, but reads
                ' FOODITEM alone, filtered only by status, text and code.
                sqlQueryString = "select * from (SELECT"

                sqlQueryString += " FOODITEM.FI_CODE FdCode,"
                sqlQueryString += " FOODITEM.FIC_DESC FdDesc,"
                sqlQueryString += " FOODITEM.FIC_ALIAS FdAlias,"

                sqlQueryString += " FOODITEM.FIC_GENRATE GenRate,"
                sqlQueryString += " FOODITEM.FIC_STAFFRATE StaffRate,"
                sqlQueryString += " FOODITEM.FIC_STAFF2RATE Staff2Rate,"
                sqlQueryString += " FOODITEM.FIC_STAFF3RATE Staff3Rate"

                sqlQueryString += " FROM FOODITEM"
                sqlQueryString += " WHERE FOODITEM.FIC_STATUS = 'Y'"

                If (StrFdDesc.Length > 0) Then
                    sqlQueryString += " AND ((FOODITEM.FIC_DESC like '%" + SqlText(StrFdDesc.ToUpper) + "%') or (FOODITEM.FIC_ALIAS like '%" + SqlText(StrFdDesc.ToUpper) + "%')) "
                End If

                If (StrFdCode.Length > 0) Then
                    sqlQueryString = sqlQueryString + " AND FOODITEM.FI_CODE= '" + SqlText(StrFdCode) + "'"
                End If

                sqlQueryString += " ORDER BY FOODITEM.FIC_DESC ASC)"
                sqlQueryString += " where rownum<=50"
                objOleComm.CommandText = sqlQueryString

                Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                    MainTable.Load(drMainData)
                End Using

                Return MainTable

            End If
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Insert New Diet
    ''' </summary>
    ''' <param name="_dietBookedDtoList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InsertDietRequest(ByVal _dietBookedDtoList As List(Of InPatDietBookingDto), Optional ByVal drcslno As String = "") As Boolean

        ' Saves one or more bookings in a single transaction. For each DTO it may close the
        ' patient's current plan and add a same-day master. It then always adds a master covering
        ' BookedDate to BookedToDate, with one item row per DietList entry. After the loop it may
        ' add a SPECIALDIET restart row and mark a dietrequest row. Any failure rolls everything
        ' back and returns False.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim objtrans As OleDbTransaction
        Dim sqlQueryString As String
        Dim Status As String = ""
        ' restartchk, ipno, Ducode and changeplannpo are overwritten for each DTO. The restart
        ' insert after the loop therefore uses the values of the last DTO in the list.
        Dim restartchk As String = "N"
        Dim instdbno As String = ""
        Dim CurrentDietBookSlNo As String = ""
        Dim dsNPO As New DataTable
        Dim dsRestart As New DataTable
        Dim dietbktomast As String = "1"
        Dim ipno As String
        Dim Ducode As String
        Dim changeplannpo As String = "N"
        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString()
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            ' Every statement below runs on objOleComm inside this transaction, so they commit or
            ' roll back together. GetPrevDiet is the exception, because it opens a connection of
            ' its own.
            objtrans = objOleConnection.BeginTransaction
            objOleComm.Transaction = objtrans

            ' The DPC_AUTOAPPROVAL setting for the session's hoCode decides the DBC_APPROVAL value
            ' written on the new masters.
            sqlQueryString = " SELECT DPC_AUTOAPPROVAL from DIETPARAM where DPC_MHCODE='" & SqlText(HttpContext.Current.Session("hoCode")) & "' "
            objOleComm.CommandText = sqlQueryString
            Status = IIf(IsDBNull(objOleComm.ExecuteScalar()), "", objOleComm.ExecuteScalar())
            ' Any value other than "Y" leaves Status empty, and a missing row or a NULL ends up
            ' empty too. Status is not reset inside the loop. Once a changed plan sets it to "Y",
            ' it stays "Y" for the remaining DTOs.
            Status = IIf(Status = "Y", "Y", "")

            For Each _dietBookedDto As InPatDietBookingDto In _dietBookedDtoList

                restartchk = _dietBookedDto.NpoRestart
                ipno = _dietBookedDto.InPatNo
                Ducode = _dietBookedDto.DocodeNp
                changeplannpo = _dietBookedDto.ChangePlan

                ' ChangePlan "Y" closes the patient's current plan before the new masters are
                ' added. The plan closed is the latest non-cancelled master that is not a same-day
                ' one (dbc_ReqToday 'N'). Closing turns auto repeat off and stamps DBD_EDDATE.
                If changeplannpo = "Y" Then
                    ' The subquery picks the single highest serial, so at most one master is
                    ' closed per DTO even if several open masters exist.
                    sqlQueryString = "update dietbookingmast set DBC_AutoRepeatReqrd='N', DBD_EDDATE = sysdate where db_slno=(select max(db_slno) from dietbookingmast where ip_no='" & SqlText(ipno) & "' and  NVL (dbc_cancel, 'N') = 'N' and  dbc_ReqToday = 'N')"
                    objOleComm.CommandText = sqlQueryString
                    Dim inst As Integer = objOleComm.ExecuteNonQuery()

                    '************ Set Dietstatus=Y ***********
                    If _dietBookedDto.DietList.Count > 1 Then
                        Status = "Y"
                    End If

                    ' AddDietTodaymast adds an extra one-day master dated CpCurdate, flagged
                    ' dbc_ReqToday 'Y' and auto repeat 'N'. It gets its own serial from
                    ' GEN_CANDIETBOOK_SLNO for the current year and the DTO's hospital.
                    If _dietBookedDto.AddDietTodaymast = True Then
                        sqlQueryString = "select GEN_CANDIETBOOK_SLNO('" & DateTime.Now.Year & "','" & SqlText(_dietBookedDto.HospitalCode) & "') from dual"
                        objOleComm.CommandText = sqlQueryString
                        Dim DbnoResult As Object = objOleComm.ExecuteScalar()
                        ' A NULL serial becomes an empty string and is written as is. The same-day
                        ' item rows below hang under instdbno.
                        instdbno = IIf(IsDBNull(DbnoResult), "", DbnoResult)

                        sqlQueryString = "INSERT INTO DIETBOOKINGMAST "
                        sqlQueryString += "(PT_NO, DBD_DATE, DBD_TODATE, DBD_CANDDATE, US_CODE,"
                        sqlQueryString += "IP_NO, DB_SLNO, OU_CODE, DBC_CANCEL,"
                        sqlQueryString += "DBC_DIETTYPE, DBC_REMARKS,NEEDDISPOSABLECONTAINER,DBC_DIETCHANGE,DMC_MHCODE,DBC_APPROVAL,DBN_TOTALCALORY,DBC_AutoRepeatReqrd, BD_CODE, DBC_NSUSCODE,  DBD_NSEDDATE, DBD_EDDATE, dbc_ReqToday ) VALUES "
                        sqlQueryString = sqlQueryString & "('" & SqlText(_dietBookedDto.PatientNo) & "',"
                        ' Dates are formatted with the invariant culture in the dd/MM/yyyy pattern
                        ' that to_date is told to parse, so the web server's culture cannot swap
                        ' day and month.
                        sqlQueryString = sqlQueryString & "to_date('" & _dietBookedDto.CpCurdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        sqlQueryString = sqlQueryString & "to_date('" & _dietBookedDto.CpCurdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        ' DBD_CANDDATE starts out NULL. CancelToDietBooked sets it later if the
                        ' booking is cancelled.
                        sqlQueryString += " NULL,"
                        sqlQueryString = sqlQueryString & "'" & SqlText(_dietBookedDto.UserCode) & "',"
                        sqlQueryString = sqlQueryString & "'" & SqlText(_dietBookedDto.InPatNo) & "', "
                        sqlQueryString += "'" & SqlText(instdbno) & "',"
                        sqlQueryString += "'" & SqlText(_dietBookedDto.OutLetCode) & "',"
                        sqlQueryString += "'N',"
                        sqlQueryString += "'" & SqlText(_dietBookedDto.DietType) & "',"
                        ' This ? is the only placeholder in the statement. OleDb binds parameters
                        ' by position, so the remarks are supplied through objOleParam1 as
                        ' LongVarChar rather than quoted into the text.
                        sqlQueryString += "? ,"
                        If _dietBookedDto.NeedDisposable = True Then
                            sqlQueryString += "'Y',"
                        Else
                            sqlQueryString += "'N',"
                        End If
                        If _dietBookedDto.DietChange = True Then
                            sqlQueryString += "'Y','" & SqlText(_dietBookedDto.HospitalCode) & "',"
                        Else
                            sqlQueryString += "'N','" & SqlText(_dietBookedDto.HospitalCode) & "',"
                        End If
                        ' The values follow the column list: approval Status, total calories, auto
                        ' repeat 'N', bed code and NS user code, then the NS date and the edit
                        ' date below.
                        sqlQueryString = sqlQueryString & "'" & SqlText(Status) & "','" & SqlText(_dietBookedDto.TOTALCALORIE) & "','N', '" & SqlText(_dietBookedDto.Bedcode) & "', '" & SqlText(_dietBookedDto.NSUSCODE) & "', "
                        ' An NSEDDATE left at its default is written as NULL. Otherwise the
                        ' 12-hour pattern with invariant AM/PM matches Oracle's hh:mi:ss AM mask;
                        ' for example, 14:05:09 is sent as 02:05:09 PM.
                        If _dietBookedDto.NSEDDATE = Nothing Then
                            sqlQueryString += " NULL, "
                        Else
                            sqlQueryString += " to_date('" & _dietBookedDto.NSEDDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), "
                        End If
                        ' USEREDDATE is always written. The trailing 'Y' fills dbc_ReqToday, which
                        ' the ChangePlan close-out and GetDietSlno use to tell same-day masters
                        ' apart.
                        sqlQueryString = sqlQueryString + " to_date('" & _dietBookedDto.USEREDDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), 'Y')"

                        objOleComm.CommandText = sqlQueryString
                        Dim objOleParam1 As New OleDbParameter("", OleDbType.LongVarChar)
                        objOleParam1.Value = _dietBookedDto.DietRemarks
                        ' Clearing first removes any parameter left on this shared command by an
                        ' earlier master insert, so exactly one value meets the single
                        ' placeholder.
                        objOleComm.Parameters.Clear()
                        objOleComm.Parameters.Add(objOleParam1)
                        objOleComm.ExecuteNonQuery()

                        For Each ltItem As DietItem In _dietBookedDto.DietList

                            ' Plain diet items, those with no extra food code, go on the same-day
                            ' master only when they have no supply time or are flagged
                            ' AddDietToday.
                            If ltItem.ExtraFoodCode = "" Then

                                If ltItem.SupplyTimeCode = "" Or ltItem.AddDietToday = True Then

                                    sqlQueryString = "INSERT INTO DIETBOOKINGDETL"
                                    sqlQueryString += "(DBC_TYPE, DT_CODE, CS_CODE, DB_FICODE, DBN_QTY,"
                                    sqlQueryString += "DBC_CANCEL, DBN_ORDER, DB_SLNO, DBD_CANCELDATE,"
                                    sqlQueryString += "DBC_CHARGEABLE,DDC_MHCODE,DG_CODE)  VALUES "
                                    ' DBC_TYPE comes from DietBookedToPerson. Other methods in
                                    ' this class filter on the values 'P' and 'B' in this column.
                                    sqlQueryString = sqlQueryString & "('" & SqlText(ltItem.DietBookedToPerson) & "',"
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.DietCode) & "', "
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.SupplyTimeCode) & "',"
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.ExtraFoodCode) & "', "
                                    ' The quantity and the order number are written as quoted
                                    ' text, so Oracle converts them to the column types when the
                                    ' row is inserted.
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.Qty) & "',"
                                    sqlQueryString += "'N',"
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.DietBookOrders) & "',"
                                    sqlQueryString = sqlQueryString & "'" & SqlText(instdbno) & "',"
                                    sqlQueryString += " NULL,"
                                    If ltItem.Chargeable = True Then
                                        sqlQueryString = sqlQueryString & " 'Y','" & SqlText(_dietBookedDto.HospitalCode) & "','" & SqlText(ltItem.DgCode) & "')"
                                    Else
                                        sqlQueryString = sqlQueryString & " 'N','" & SqlText(_dietBookedDto.HospitalCode) & "','" & SqlText(ltItem.DgCode) & "')"
                                    End If
                                    objOleComm.CommandText = sqlQueryString
                                    objOleComm.ExecuteNonQuery()

                                End If
                            Else


                                'Add Extra food item without dt_code 
                                If ltItem.DietCode = "" And ltItem.AddDietToday = True And ltItem.ExtraFoodCode <> "" And dietbktomast = "1" Then

                                    sqlQueryString = "INSERT INTO DIETBOOKINGDETL"
                                    sqlQueryString += "(DBC_TYPE, DT_CODE, CS_CODE, DB_FICODE, DBN_QTY,"
                                    sqlQueryString += "DBC_CANCEL, DBN_ORDER, DB_SLNO, DBD_CANCELDATE,Dbc_ItemRemarks,"
                                    sqlQueryString += "DBC_CHARGEABLE,DDC_MHCODE,DG_CODE)  VALUES "
                                    sqlQueryString = sqlQueryString & "('" & SqlText(ltItem.DietBookedToPerson) & "',"
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.DietCode) & "', "
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.SupplyTimeCode) & "',"
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.ExtraFoodCode) & "', "
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.Qty) & "',"
                                    sqlQueryString += "'N',"
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.DietBookOrders) & "',"
                                    sqlQueryString = sqlQueryString & "'" & SqlText(instdbno) & "',"
                                    sqlQueryString += " NULL,"
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.ItemRemarks) & "',"
                                    If ltItem.Chargeable = True Then
                                        sqlQueryString = sqlQueryString & " 'Y','" & SqlText(_dietBookedDto.HospitalCode) & "','" & SqlText(ltItem.DgCode) & "')"
                                    Else
                                        sqlQueryString = sqlQueryString & " 'N','" & SqlText(_dietBookedDto.HospitalCode) & "','" & SqlText(ltItem.DgCode) & "')"
                                    End If
                                    objOleComm.CommandText = sqlQueryString
                                    objOleComm.ExecuteNonQuery()
                                    dietbktomast = "0"
                                End If
                                dietbktomast = "1"
                            End If
                        Next

                    End If
                End If

                ' Every DTO gets a regular master whatever ChangePlan says. Its serial is taken
                ' inside the same transaction and stored in the DTO's DietBookSlNo, which the item
                ' inserts below read.
                sqlQueryString = "select GEN_CANDIETBOOK_SLNO('" & DateTime.Now.Year & "','" & SqlText(_dietBookedDto.HospitalCode) & "') from dual"
                objOleComm.CommandText = sqlQueryString
                Dim DietBookSlnoResult As Object = objOleComm.ExecuteScalar()
                _dietBookedDto.DietBookSlNo = IIf(IsDBNull(DietBookSlnoResult), "", DietBookSlnoResult)

                sqlQueryString = "INSERT INTO DIETBOOKINGMAST "
                sqlQueryString += "(PT_NO, DBD_DATE, DBD_TODATE, DBD_CANDDATE, US_CODE,"
                sqlQueryString += "IP_NO, DB_SLNO, OU_CODE, DBC_CANCEL,"
                ' Unlike the same-day insert, this column list does not include
                ' DBC_AutoRepeatReqrd or dbc_ReqToday.
                sqlQueryString += "DBC_DIETTYPE, DBC_REMARKS,NEEDDISPOSABLECONTAINER,DBC_DIETCHANGE,DMC_MHCODE,DBC_APPROVAL,DBN_TOTALCALORY, BD_CODE, DBC_NSUSCODE, DBD_NSEDDATE, DBD_EDDATE) VALUES "
                sqlQueryString = sqlQueryString & "('" & SqlText(_dietBookedDto.PatientNo) & "',"
                ' The regular master spans BookedDate to BookedToDate, whereas the same-day master
                ' uses CpCurdate for both ends.
                sqlQueryString = sqlQueryString & "to_date('" & _dietBookedDto.BookedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                sqlQueryString = sqlQueryString & "to_date('" & _dietBookedDto.BookedToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                sqlQueryString += " NULL,"
                sqlQueryString = sqlQueryString & "'" & SqlText(_dietBookedDto.UserCode) & "',"
                sqlQueryString = sqlQueryString & "'" & SqlText(_dietBookedDto.InPatNo) & "', "
                sqlQueryString = sqlQueryString & "'" & SqlText(_dietBookedDto.DietBookSlNo) & "',"
                sqlQueryString = sqlQueryString & "'" & SqlText(_dietBookedDto.OutLetCode) & "',"
                sqlQueryString += "'N',"
                sqlQueryString = sqlQueryString & "'" & SqlText(_dietBookedDto.DietType) & "',"
                sqlQueryString += "? ,"
                If _dietBookedDto.NeedDisposable = True Then
                    sqlQueryString += "'Y',"
                Else
                    sqlQueryString += "'N',"
                End If
                If _dietBookedDto.DietChange = True Then
                    sqlQueryString = sqlQueryString + "'Y','" & SqlText(_dietBookedDto.HospitalCode) & "',"
                Else
                    sqlQueryString = sqlQueryString + "'N','" & SqlText(_dietBookedDto.HospitalCode) & "',"
                End If
                ' The values follow the column list: approval Status, total calories, bed code and
                ' NS user code, then the NS date and the edit date below.
                sqlQueryString = sqlQueryString + "'" & SqlText(Status) & "','" & SqlText(_dietBookedDto.TOTALCALORIE) & "',  '" & SqlText(_dietBookedDto.Bedcode) & "',  '" & SqlText(_dietBookedDto.NSUSCODE) & "', "
                If _dietBookedDto.NSEDDATE = Nothing Then
                    sqlQueryString += " NULL, "
                Else
                    sqlQueryString += " to_date('" & _dietBookedDto.NSEDDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), "
                End If
                sqlQueryString = sqlQueryString + " to_date('" & _dietBookedDto.USEREDDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'))"
                objOleComm.CommandText = sqlQueryString
                Dim objOleParam As New OleDbParameter("", OleDbType.LongVarChar)
                objOleParam.Value = _dietBookedDto.DietRemarks
                objOleComm.Parameters.Clear()
                objOleComm.Parameters.Add(objOleParam)
                ' The remarks go through the placeholder again, after the collection is cleared of
                ' the parameter left by any same-day insert.
                objOleComm.ExecuteNonQuery()

                ' Every item is inserted here, including those already copied to the same-day
                ' master. Each uses the DBN_ORDER the caller set in DietBookOrders and starts with
                ' DBC_CANCEL 'N'.
                For Each ltItem As DietItem In _dietBookedDto.DietList
                    sqlQueryString = "INSERT INTO DIETBOOKINGDETL"
                    sqlQueryString += "(DBC_TYPE, DT_CODE, CS_CODE, DB_FICODE, DBN_QTY,"
                    sqlQueryString += "DBC_CANCEL, DBN_ORDER, DB_SLNO, DBD_CANCELDATE,Dbc_ItemRemarks,"
                    sqlQueryString += "DBC_CHARGEABLE,DDC_MHCODE,DG_CODE)  VALUES "
                    sqlQueryString = sqlQueryString & "('" & SqlText(ltItem.DietBookedToPerson) & "',"
                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.DietCode) & "', "
                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.SupplyTimeCode) & "',"
                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.ExtraFoodCode) & "', "
                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.Qty) & "',"
                    sqlQueryString += "'N',"
                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.DietBookOrders) & "',"
                    sqlQueryString = sqlQueryString & "'" & SqlText(_dietBookedDto.DietBookSlNo) & "',"
                    sqlQueryString += " NULL,"
                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.ItemRemarks) & "' ,"
                    If ltItem.Chargeable = True Then
                        sqlQueryString = sqlQueryString & " 'Y','" & SqlText(_dietBookedDto.HospitalCode) & "','" & SqlText(ltItem.DgCode) & "')"
                    Else
                        sqlQueryString = sqlQueryString & " 'N','" & SqlText(_dietBookedDto.HospitalCode) & "','" & SqlText(ltItem.DgCode) & "')"
                    End If

                    objOleComm.CommandText = sqlQueryString
                    objOleComm.ExecuteNonQuery()
                Next

            Next


            ' restartchk holds the last DTO's NpoRestart. A value of "Y" records a restart row
            ' with SDC_NPO 'N', SDC_RESTART 'Y' and the previous diet code from GetPrevDiet.
            If restartchk = "Y" Then
                Dim sp_sql As String = ""
                Dim sp_max_sql As String = ""
                Dim sp_slno As String = ""
                ' The year goes into GEN_SPECIALDIET_SLNO as a bare number, whereas
                ' GEN_CANDIETBOOK_SLNO receives it quoted.
                sp_max_sql = " select GEN_SPECIALDIET_SLNO(" & DateTime.Today.Year & ") from dual "
                objOleComm.CommandText = sp_max_sql
                Dim SpSlnoResult As Object = objOleComm.ExecuteScalar()
                sp_slno = IIf(IsDBNull(SpSlnoResult), "", SpSlnoResult)
                ' GetPrevDiet reads through its own connection, outside this transaction. The
                ' masters inserted above are not visible to it yet, so it reports what was
                ' committed before this call.
                sp_sql = GetPrevDiet(ipno)
                sp_max_sql = " INSERT INTO SPECIALDIET ( "
                sp_max_sql = sp_max_sql & "                         SDC_NPO, "
                sp_max_sql = sp_max_sql & "                         SDC_RESTART, "
                sp_max_sql = sp_max_sql & "                         SDC_PREVDIET, "
                sp_max_sql = sp_max_sql & "                         SDC_CANCEL, "
                sp_max_sql = sp_max_sql & "                         SDD_DATE, "
                sp_max_sql = sp_max_sql & "                         OU_CODE, "
                sp_max_sql = sp_max_sql & "                         US_CODE, "
                sp_max_sql = sp_max_sql & "                         SD_SLNO, "
                sp_max_sql = sp_max_sql & "                         IP_NO, "
                sp_max_sql = sp_max_sql & "                         DO_CODE, "
                sp_max_sql = sp_max_sql & "                         EDDATE) "
                sp_max_sql = sp_max_sql & "     VALUES ("
                sp_max_sql = sp_max_sql & "             'N', "
                sp_max_sql = sp_max_sql & "             'Y', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(sp_sql) & "', "
                sp_max_sql = sp_max_sql & "             'N', "
                sp_max_sql = sp_max_sql & "             sysdate, "
                ' The outlet and user codes come from the session rather than from the DTO. The
                ' doctor code comes from the last DTO's DocodeNp.
                sp_max_sql = sp_max_sql & "             '" & SqlText(HttpContext.Current.Session("OutletCode")) & "', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(HttpContext.Current.Session("UserCode")) & "', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(sp_slno) & "', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(ipno) & "', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(Ducode) & "', "
                sp_max_sql = sp_max_sql & "             sysdate) "
                objOleComm.CommandText = sp_max_sql
                Dim rownums As Integer = objOleComm.ExecuteNonQuery()
            End If

            ' A non-empty drcslno marks that dietrequest as scheduled. It sets status 'Y', records
            ' the session user as the scheduler, and sets both dates to sysdate.
            If drcslno <> "" Then
                Dim upSql As String = ""

                upSql = " UPDATE "
                upSql = upSql & "  dietrequest "
                upSql = upSql & " SET "
                upSql = upSql & "  DRC_REQSTATUS = 'Y',"
                upSql = upSql & "   DRC_SCHUSCODE = '" & SqlText(HttpContext.Current.Session("UserCode")) & "',"
                upSql = upSql & "  DRD_SCHDATE = sysdate ,"
                upSql = upSql & "  DRD_EDDATE = sysdate "
                upSql = upSql & "  WHERE "
                upSql = upSql & "  DRC_SLNO = '" & SqlText(drcslno) & "'"
                objOleComm.CommandText = upSql
                objOleComm.ExecuteNonQuery()
            End If
            ' The commit is reached only after every statement has succeeded. Any exception before
            ' it skips the commit and ends in the rollback below.
            objtrans.Commit()
            Return True

        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' objtrans is still Nothing if the failure came before BeginTransaction, for example
            ' when Open throws, hence the check before rolling back.
            If objtrans IsNot Nothing Then objtrans.Rollback()
            Return False
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' For Updating booking detail tab .....Cha
    ''' </summary>
    ''' <param name="_dietBookedDto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateToDietBookingDetailTab(ByVal _dietBookedDto As InPatDietBookingDto) As Boolean

        ' Saves edits to one existing booking identified by DietBookSlNo. Header fields are saved
        ' first. For a changed plan it then sets approval and handles the same-day master. Finally
        ' each DietList item gets one UPDATE, INSERT or cancel. Everything runs in one transaction
        ' and returns False after rollback on any error.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim objtrans As OleDbTransaction
        Dim sqlQueryString As String
        Dim ipno As String
        Dim changeplan As String = "N"
        Dim Status_ As String = ""
        Dim addexc As String = "1"
        ' todietslno becomes "Y" only when this call creates the same-day master. That sends every
        ' item through the fresh-master branch of the loop below.
        Dim todietslno As String = ""
        Dim instdbno1 As String = ""
        Dim datadt As New DataTable
        Dim dbs = ""
        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString()
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            objtrans = objOleConnection.BeginTransaction
            objOleComm.Transaction = objtrans

            ' The disposable flag is written in its own statement, ahead of the other header
            ' fields.
            sqlQueryString = "UPDATE DIETBOOKINGMAST SET NEEDDISPOSABLECONTAINER='" & IIf(_dietBookedDto.NeedDisposable = True, "Y", "N") & "'"
            sqlQueryString = sqlQueryString & " WHERE DB_SLNO = '" & SqlText(_dietBookedDto.DietBookSlNo) & "'"
            objOleComm.CommandText = sqlQueryString
            Dim inst As Integer = objOleComm.ExecuteNonQuery()


            ''   New field   "DBN_TOTALCALORY", Set from header
            sqlQueryString = "UPDATE DIETBOOKINGMAST SET DBC_REMARKS= '" & SqlText(_dietBookedDto.DietRemarks) & "',DBN_TOTALCALORY='" & SqlText(_dietBookedDto.TOTALCALORIE) & "', "
            ' The diet type, user code and edit time are overwritten on every save, together with
            ' remarks and calories.
            sqlQueryString = sqlQueryString + "DBC_DIETTYPE = '" & SqlText(_dietBookedDto.DietType) & "', "
            sqlQueryString = sqlQueryString + "US_CODE = '" & SqlText(_dietBookedDto.UserCode) & "', DBD_EDDATE = sysdate "
            ' The NS user and NS date change only when NSUSCODE is non-empty; with an empty code
            ' both keep their stored values.
            If _dietBookedDto.NSUSCODE <> "" Then
                sqlQueryString = sqlQueryString & ", DBC_NSUSCODE = '" & SqlText(_dietBookedDto.NSUSCODE) & "', "
                sqlQueryString = sqlQueryString & " DBD_NSEDDATE = to_date('" & _dietBookedDto.NSEDDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM') "
            End If
            sqlQueryString = sqlQueryString + " where DB_SLNO = '" & SqlText(_dietBookedDto.DietBookSlNo) & "'"
            objOleComm.CommandText = sqlQueryString
            Dim inst1 As Integer = objOleComm.ExecuteNonQuery()

            ' ipno and changeplan are taken from the DTO once, because the same-day queries below
            ' filter on them.
            ipno = _dietBookedDto.InPatNo
            changeplan = _dietBookedDto.ChangePlan

            If changeplan = "Y" Then
                ' More than one item in a changed plan sets approval 'Y' on this booking, but only
                ' while its master belongs to this patient and is not cancelled.
                If _dietBookedDto.DietList.Count > 1 Then

                    Status_ = "Y"

                    sqlQueryString = "update dietbookingmast set DBC_APPROVAL='Y' where db_slno= '" & SqlText(_dietBookedDto.DietBookSlNo) & "' and  ip_no='" & SqlText(ipno) & "' and  NVL (dbc_cancel, 'N') = 'N'"
                    objOleComm.CommandText = sqlQueryString
                    objOleComm.ExecuteNonQuery()
                End If

                If _dietBookedDto.AddDietTodaymast = True Then

                    ' Looks for an existing same-day master: one dated CpCurdate for this patient,
                    ' not cancelled, with at least one item in group Dietcodemast. GROUP BY yields
                    ' one row per serial, and ExecuteScalar takes the first.
                    sqlQueryString = " select DIETBOOKINGDETL.db_slno from dietbookingmast, DIETBOOKINGDETL  where dietbookingmast.DB_SLNO = DIETBOOKINGDETL.DB_SLNO "
                    sqlQueryString = sqlQueryString & "and DBD_DATE =   to_date('" & _dietBookedDto.CpCurdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                    sqlQueryString = sqlQueryString + "and DIETBOOKINGDETL.dg_code =  '" & SqlText(_dietBookedDto.Dietcodemast) & "' and dietbookingmast.ip_no = '" & SqlText(ipno) & "'"
                    sqlQueryString = sqlQueryString + " and dietbookingmast.dbc_cancel = 'N' group by DIETBOOKINGDETL.db_slno "
                    objOleComm.CommandText = sqlQueryString
                    dbs = objOleComm.ExecuteScalar()
                    ' With no matching row, dbs is Nothing, which VB's = treats as equal to an
                    ' empty string. A new same-day master is then created with a fresh serial.
                    If dbs = "" Then

                        todietslno = "Y"

                        sqlQueryString = "select GEN_CANDIETBOOK_SLNO('" & DateTime.Now.Year & "','" & SqlText(_dietBookedDto.HospitalCode) & "') from dual"
                        objOleComm.CommandText = sqlQueryString

                        Dim DbsResult As Object = objOleComm.ExecuteScalar()
                        ' The new serial replaces the empty dbs, so the item inserts that follow
                        ' attach to the master about to be written.
                        dbs = IIf(IsDBNull(DbsResult), "", DbsResult)

                        sqlQueryString = "INSERT INTO DIETBOOKINGMAST "
                        sqlQueryString += "(PT_NO, DBD_DATE, DBD_TODATE, DBD_CANDDATE, US_CODE,"
                        sqlQueryString += "IP_NO, DB_SLNO, OU_CODE, DBC_CANCEL,"
                        sqlQueryString += "DBC_DIETTYPE, DBC_REMARKS,NEEDDISPOSABLECONTAINER,DBC_DIETCHANGE,DMC_MHCODE,DBC_APPROVAL,DBN_TOTALCALORY,DBC_AutoRepeatReqrd, BD_CODE, DBC_NSUSCODE, DBD_NSEDDATE, DBD_EDDATE, dbc_ReqToday) VALUES "
                        sqlQueryString = sqlQueryString & "('" & SqlText(_dietBookedDto.PatientNo) & "',"
                        sqlQueryString = sqlQueryString & "to_date('" & _dietBookedDto.CpCurdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        sqlQueryString = sqlQueryString & "to_date('" & _dietBookedDto.CpCurdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        sqlQueryString += " NULL,"
                        sqlQueryString = sqlQueryString & "'" & SqlText(_dietBookedDto.UserCode) & "',"
                        sqlQueryString = sqlQueryString & "'" & SqlText(_dietBookedDto.InPatNo) & "', "
                        sqlQueryString += "'" & SqlText(dbs) & "',"
                        sqlQueryString += "'" & SqlText(_dietBookedDto.OutLetCode) & "',"
                        sqlQueryString += "'N',"
                        sqlQueryString += "'" & SqlText(_dietBookedDto.DietType) & "',"
                        sqlQueryString += "? ,"
                        If _dietBookedDto.NeedDisposable = True Then
                            sqlQueryString += "'Y',"
                        Else
                            sqlQueryString += "'N',"
                        End If
                        If _dietBookedDto.DietChange = True Then
                            sqlQueryString += "'Y','" & SqlText(_dietBookedDto.HospitalCode) & "',"
                        Else
                            sqlQueryString += "'N','" & SqlText(_dietBookedDto.HospitalCode) & "',"
                        End If
                        sqlQueryString = sqlQueryString & "'" & SqlText(Status_) & "','" & SqlText(_dietBookedDto.TOTALCALORIE) & "','N', '" & SqlText(_dietBookedDto.Bedcode) & "', '" & SqlText(_dietBookedDto.NSUSCODE) & "', "
                        If _dietBookedDto.NSEDDATE = Nothing Then
                            sqlQueryString += " NULL, "
                        Else
                            sqlQueryString += " to_date('" & _dietBookedDto.NSEDDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), "
                        End If
                        ' As in InsertDietRequest, the trailing 'Y' fills dbc_ReqToday, and the
                        ' remarks are bound through the single ? placeholder.
                        sqlQueryString = sqlQueryString + " to_date('" & _dietBookedDto.USEREDDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), 'Y')"
                        objOleComm.CommandText = sqlQueryString
                        Dim objOleParam As New OleDbParameter("", OleDbType.LongVarChar)
                        objOleParam.Value = _dietBookedDto.DietRemarks
                        objOleComm.Parameters.Clear()
                        objOleComm.Parameters.Add(objOleParam)
                        objOleComm.ExecuteNonQuery()

                    End If
                    For Each ltItem As DietItem In _dietBookedDto.DietList

                        ' For a newly created same-day master, items are inserted with the order
                        ' they already carry. Continue For then skips the append path below, so
                        ' none of them takes a new order number.
                        If todietslno = "Y" Then

                            If ltItem.ExtraFoodCode = "" Then

                                If ltItem.SupplyTimeCode = "" Or ltItem.AddDietToday = True Then

                                    sqlQueryString = "INSERT INTO DIETBOOKINGDETL"
                                    sqlQueryString += "(DBC_TYPE, DT_CODE, CS_CODE, DB_FICODE, DBN_QTY,"
                                    sqlQueryString += "DBC_CANCEL, DBN_ORDER, DB_SLNO, DBD_CANCELDATE,"
                                    sqlQueryString += "DBC_CHARGEABLE,DDC_MHCODE,DG_CODE)  VALUES "
                                    sqlQueryString = sqlQueryString & "('" & SqlText(ltItem.DietBookedToPerson) & "',"
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.DietCode) & "', "
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.SupplyTimeCode) & "',"
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.ExtraFoodCode) & "', "
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.Qty) & "',"
                                    sqlQueryString += "'N',"
                                    'If Supply Time null pass diet order else supply check order
                                    If ltItem.SupplyTimeCode = "" Then
                                        sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.DietBookOrders) & "',"
                                    Else
                                        sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.DietBookOrdersCP) & "',"
                                    End If
                                    sqlQueryString = sqlQueryString & "'" & SqlText(dbs) & "',"
                                    sqlQueryString += " NULL,"
                                    If ltItem.Chargeable = True Then
                                        sqlQueryString = sqlQueryString & " 'Y','" & SqlText(_dietBookedDto.HospitalCode) & "','" & SqlText(ltItem.DgCode) & "')"
                                    Else
                                        sqlQueryString = sqlQueryString & " 'N','" & SqlText(_dietBookedDto.HospitalCode) & "','" & SqlText(ltItem.DgCode) & "')"
                                    End If
                                    objOleComm.CommandText = sqlQueryString
                                    objOleComm.ExecuteNonQuery()
                                End If
                            Else

                                ' An extra food item joins the new same-day master only when it
                                ' has no diet code and is flagged AddDietToday. It uses
                                ' DietBookOrdersCP as its order.
                                If ltItem.DietCode = "" And ltItem.AddDietToday = True And ltItem.ExtraFoodCode <> "" And addexc = "1" Then

                                    sqlQueryString = "INSERT INTO DIETBOOKINGDETL"
                                    sqlQueryString += "(DBC_TYPE, DT_CODE, CS_CODE, DB_FICODE, DBN_QTY,"
                                    sqlQueryString += "DBC_CANCEL, DBN_ORDER, DB_SLNO, DBD_CANCELDATE,Dbc_ItemRemarks,"
                                    sqlQueryString += "DBC_CHARGEABLE,DDC_MHCODE,DG_CODE)  VALUES "
                                    sqlQueryString = sqlQueryString & "('" & SqlText(ltItem.DietBookedToPerson) & "',"
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.DietCode) & "', "
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.SupplyTimeCode) & "',"
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.ExtraFoodCode) & "', "
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.Qty) & "',"
                                    sqlQueryString += "'N',"
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.DietBookOrdersCP) & "',"
                                    sqlQueryString = sqlQueryString & "'" & SqlText(dbs) & "',"
                                    sqlQueryString += " NULL,"
                                    sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.ItemRemarks) & "',"
                                    If ltItem.Chargeable = True Then
                                        sqlQueryString = sqlQueryString & " 'Y','" & SqlText(_dietBookedDto.HospitalCode) & "','" & SqlText(ltItem.DgCode) & "')"
                                    Else
                                        sqlQueryString = sqlQueryString & " 'N','" & SqlText(_dietBookedDto.HospitalCode) & "','" & SqlText(ltItem.DgCode) & "')"
                                    End If
                                    objOleComm.CommandText = sqlQueryString
                                    objOleComm.ExecuteNonQuery()
                                    addexc = "0"
                                End If
                                addexc = "1"
                            End If

                            ' Moves to the next item, so items written to a fresh same-day master
                            ' are not appended a second time.
                            Continue For

                        End If

                        ' With an existing same-day master, only items that are new (no order) or
                        ' flagged AddDietToday are appended to it, each under the next free order
                        ' number.
                        If ltItem.DietBookOrders.Length = 0 Or ltItem.AddDietToday = True Then

                            ' max(dbn_order) + 1 gives the next order on that master; with orders
                            ' 1, 2 and 5 the new row gets 6. The read runs inside the transaction,
                            ' so rows appended earlier in this loop are counted.
                            sqlQueryString = "select max ( dbn_order ) + 1 from dietbookingdetl where db_slno ='" + SqlText(dbs) + "' "
                            objOleComm.CommandText = sqlQueryString
                            Dim dborder As String = objOleComm.ExecuteScalar

                            sqlQueryString = "INSERT INTO DIETBOOKINGDETL"
                            sqlQueryString += "(DBC_TYPE, DT_CODE, CS_CODE, DB_FICODE, DBN_QTY,"
                            sqlQueryString += "DBC_CANCEL, DBN_ORDER, DB_SLNO, DBD_CANCELDATE,Dbc_ItemRemarks,"
                            sqlQueryString += "DBC_CHARGEABLE,DDC_MHCODE,DG_CODE)  VALUES "
                            sqlQueryString = sqlQueryString & "('" & SqlText(ltItem.DietBookedToPerson) & "',"
                            sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.DietCode) & "', "
                            sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.SupplyTimeCode) & "',"
                            sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.ExtraFoodCode) & "', "
                            sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.Qty) & "',"
                            sqlQueryString += "'N',"
                            ' The computed order is used only for the same-day row. The item's own
                            ' DietBookOrders is left untouched for the update pass below.
                            sqlQueryString = sqlQueryString & "'" & SqlText(dborder) & "',"
                            sqlQueryString = sqlQueryString & "'" & SqlText(dbs) & "',"
                            sqlQueryString += " NULL,"
                            sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.ItemRemarks) & "',"

                            If ltItem.Chargeable = True Then
                                sqlQueryString = sqlQueryString & " 'Y','" & SqlText(_dietBookedDto.HospitalCode) & "','" & SqlText(ltItem.DgCode) & "')"
                            Else
                                sqlQueryString = sqlQueryString & " 'N','" & SqlText(_dietBookedDto.HospitalCode) & "','" & SqlText(ltItem.DgCode) & "')"
                            End If
                            objOleComm.CommandText = sqlQueryString
                            objOleComm.ExecuteNonQuery()
                        End If
                    Next
                End If
            End If

            ' Applies each item to the booking itself. Live items with an order are updated in
            ' place, live items without one are inserted with the next order, and items in state
            ' "C" are cancelled if they were saved before.
            For Each ltItem As DietItem In _dietBookedDto.DietList

                ' ListDbState "C" marks an item the caller removed; every other state means the
                ' item is still wanted.
                If ltItem.ListDbState <> "C" Then

                    If ltItem.DietBookOrders.Length > 0 Then


                        sqlQueryString = "UPDATE DIETBOOKINGDETL SET"
                        sqlQueryString = sqlQueryString & " DBC_TYPE = '" & SqlText(ltItem.DietBookedToPerson) & "',"
                        sqlQueryString = sqlQueryString & " DT_CODE = '" & SqlText(ltItem.DietCode) & "',"
                        sqlQueryString = sqlQueryString & " CS_CODE = '" & SqlText(ltItem.SupplyTimeCode) & "',"
                        sqlQueryString = sqlQueryString & " DB_FICODE = '" & SqlText(ltItem.ExtraFoodCode) & "',"
                        sqlQueryString = sqlQueryString & " DBN_QTY = '" & SqlText(ltItem.Qty) & "',"
                        sqlQueryString = sqlQueryString & " DBN_ORDER = '" & SqlText(ltItem.DietBookOrders) & "',"
                        sqlQueryString = sqlQueryString & " DDC_MHCODE = '" & SqlText(_dietBookedDto.HospitalCode) & "',"

                        If ltItem.Chargeable = True Then
                            sqlQueryString = sqlQueryString & " DBC_CHARGEABLE = 'Y',"
                        Else
                            sqlQueryString = sqlQueryString & " DBC_CHARGEABLE = 'N',"
                        End If

                        sqlQueryString = sqlQueryString & " DG_CODE = '" & SqlText(ltItem.DgCode) & "', "
                        sqlQueryString = sqlQueryString & "Dbc_ItemRemarks='" & SqlText(ltItem.ItemRemarks) & "' "
                        ' The row is located by DB_SLNO and the item's existing DBN_ORDER.
                        ' DBN_ORDER is rewritten with the same value, so the key does not change.
                        sqlQueryString = sqlQueryString & " WHERE DBN_ORDER = '" & SqlText(ltItem.DietBookOrders) & "'"
                        sqlQueryString = sqlQueryString & " AND DB_SLNO = '" & SqlText(_dietBookedDto.DietBookSlNo) & "'"
                    Else

                        ''''''''''''' To take next diet order ''''''''''''''''''''
                        sqlQueryString = "select max ( dbn_order ) + 1 from dietbookingdetl where db_slno ='" + SqlText(_dietBookedDto.DietBookSlNo) + "' "
                        objOleComm.CommandText = sqlQueryString
                        ' The new order is written back to the item as well as into the INSERT.
                        ' For example, with orders 1 to 3 already saved, the new item gets 4.
                        ltItem.DietBookOrders = objOleComm.ExecuteScalar

                        sqlQueryString = "INSERT INTO DIETBOOKINGDETL"
                        sqlQueryString += "(DBC_TYPE, DT_CODE, CS_CODE, DB_FICODE, DBN_QTY,"
                        ' Here DDC_MHCODE comes before DBC_CHARGEABLE in the column list, and the
                        ' values below follow that same order.
                        sqlQueryString += "DBC_CANCEL, DBN_ORDER, DB_SLNO, DBD_CANCELDATE,Dbc_ItemRemarks,DDC_MHCODE, "
                        sqlQueryString += "DBC_CHARGEABLE,DG_CODE)  VALUES "
                        sqlQueryString = sqlQueryString & "('" & SqlText(ltItem.DietBookedToPerson) & "',"
                        sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.DietCode) & "', "
                        sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.SupplyTimeCode) & "',"
                        sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.ExtraFoodCode) & "', "
                        sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.Qty) & "',"
                        sqlQueryString += "'N',"
                        sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.DietBookOrders) & "',"
                        sqlQueryString = sqlQueryString & "'" & SqlText(_dietBookedDto.DietBookSlNo) & "',"
                        sqlQueryString += " NULL,"
                        sqlQueryString = sqlQueryString & "'" & SqlText(ltItem.ItemRemarks) & "',"
                        sqlQueryString = sqlQueryString & "'" & SqlText(_dietBookedDto.HospitalCode) & "',"

                        If ltItem.Chargeable = True Then
                            sqlQueryString = sqlQueryString & " 'Y','" & SqlText(ltItem.DgCode) & "')"
                        Else
                            sqlQueryString = sqlQueryString & " 'N','" & SqlText(ltItem.DgCode) & "')"
                        End If

                    End If
                Else

                    If ltItem.DietBookOrders.Length > 0 Then

                        ' Cancelling does not delete the row. It sets DBC_CANCEL 'C', the cancel
                        ' date and the session user, so the row stays in the table as history.
                        sqlQueryString = "UPDATE DIETBOOKINGDETL SET DBC_CANCEL='C', DBD_CANCELDATE=sysdate, DBC_CANUSCODE = '" & SqlText(HttpContext.Current.Session("UserCode")) & "' "
                        sqlQueryString = sqlQueryString & " WHERE DB_SLNO='" & SqlText(_dietBookedDto.DietBookSlNo) & "' AND DBN_ORDER='" & SqlText(ltItem.DietBookOrders) & "'"

                    Else

                        ' An item marked "C" that never received an order was never saved, so
                        ' there is nothing to cancel.
                        Continue For

                    End If

                End If

                ' Runs whichever UPDATE or INSERT the branches above built for this item.
                objOleComm.CommandText = sqlQueryString
                objOleComm.ExecuteNonQuery()
            Next

            objtrans.Commit()
            Return True
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If objtrans IsNot Nothing Then objtrans.Rollback()
            Return False
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Cancel to Diet Booked
    ''' </summary>
    ''' <param name="_dietBookedDtoList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CancelToDietBooked(ByVal _dietBookedDtoList As List(Of InPatDietBookingDto)) As Boolean

        ' Cancels the whole diet list using the diet serial number

        Dim objErrorHandlingDAL As New AppSettings
        ' Each DTO cancels its master only where DB_SLNO and PT_NO both match after trimming. A
        ' serial that belongs to another patient updates nothing and raises no error. Item rows
        ' keep their own cancel flags.
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim objtrans As OleDbTransaction
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable
        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            objtrans = objOleConnection.BeginTransaction
            objOleComm.Transaction = objtrans

            For Each _dietBookedDto As InPatDietBookingDto In _dietBookedDtoList

                sqlQueryString = "UPDATE DIETBOOKINGMAST SET DBC_CANCEL='C',"
                ' DBD_CANDDATE and DBD_EDDATE both take the database server's current time.
                sqlQueryString = sqlQueryString & " DBD_CANDDATE=sysdate, DBD_EDDATE = sysdate"
                sqlQueryString = sqlQueryString + " where DB_SLNO='" & SqlText(_dietBookedDto.DietBookSlNo.Trim) & "'"
                sqlQueryString = sqlQueryString + " AND PT_NO='" & SqlText(_dietBookedDto.PatientNo.Trim) & "'"


                objOleComm.CommandText = sqlQueryString
                objOleComm.ExecuteNonQuery()

            Next
            ' All cancellations commit together, so a failure on any DTO also undoes the ones
            ' before it.
            objtrans.Commit()
            Return True
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If objtrans IsNot Nothing Then objtrans.Rollback()
            Return False
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Stop DietBooked 
    ''' </summary>
    ''' <param name="_DietStoppedlst"></param>
    ''' <param name="ip_NO"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StopDietBooked(ByVal _DietStoppedlst As List(Of InPatDietBookingDto), ByVal ip_NO As String, Optional ByVal stopDate As Date = Nothing, Optional ByVal stopFromDate As Date = Nothing, Optional ByVal stopToDate As Date = Nothing, Optional ByVal drcslno As String = "") As String
        ' Stops or resumes single items, each given as a DTO with DietBookSlNo, DBN_ORDER and the
        ' wanted DBC_STOP. It returns "Success" if any row changed, or "None" if the handled items
        ' needed no change. It returns "" if no DTO was handled, and "Error" after a rollback. For
        ' a stopDate other than today it first finds or builds that day's masters.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim objtrans As OleDbTransaction
        Dim sqlQueryString As String = ""
        Dim MainTable As DataTable
        Dim MaxDate As New DataTable
        Dim Status As String = ""
        Dim sqlScript As String = ""
        Dim TableDb_Slno As New DataTable
        Dim Countdbs As Integer = 0
        Dim sysDate As Date
        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            objtrans = objOleConnection.BeginTransaction
            objOleComm.Transaction = objtrans
            Dim dbcount As Integer = 0
            Dim costdate As Int16 = 0
            ' sysDate is today's local date with no time. It is compared with stopDate and
            ' formatted as today's date in the queries.
            sysDate = Date.Today
            '*****************************************      If Date Range Selected   **********************************************************************
            If stopDate <> Nothing Then
                ' For any day other than today, the method first looks for active masters of this
                ' patient and the session hospital on stopDate.
                If stopDate <> sysDate Then ''If otherthan today
                    sqlQueryString = " SELECT DIETBOOKINGMAST.DB_SLNO "
                    sqlQueryString = sqlQueryString + "  FROM dietbookingmast "
                    sqlQueryString = sqlQueryString + " WHERE     dbc_cancel = 'N' "
                    sqlQueryString = sqlQueryString + "       AND dbd_date = TO_DATE ('" & stopDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
                    sqlQueryString = sqlQueryString + "       AND dietbookingmast.DMC_MHCODE = '" & SqlText(HttpContext.Current.Session("hoCode")) & "' "
                    sqlQueryString = sqlQueryString + "       AND DIETBOOKINGMAST.IP_NO = '" & SqlText(ip_NO) & "' "
                    objOleComm.CommandText = sqlQueryString
                    Using drMaindata = objOleComm.ExecuteReader()
                        TableDb_Slno.Load(drMaindata)
                    End Using

                    ' If no master exists yet on stopDate, each of today's active masters is
                    ' copied to a new master dated stopDate, together with its 'P' item rows. The
                    ' stop changes are then applied to the copy.
                    If TableDb_Slno.Rows.Count = 0 Then

                        sqlQueryString = " SELECT DIETBOOKINGMAST.DB_SLNO "
                        sqlQueryString = sqlQueryString + "  FROM dietbookingmast "
                        sqlQueryString = sqlQueryString + " WHERE     dbc_cancel = 'N' "
                        sqlQueryString = sqlQueryString + "       AND dbd_date = TO_DATE ('" & sysDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
                        sqlQueryString = sqlQueryString + "       AND dietbookingmast.DMC_MHCODE = '" & SqlText(HttpContext.Current.Session("hoCode")) & "' "
                        sqlQueryString = sqlQueryString + "       AND DIETBOOKINGMAST.IP_NO = '" & SqlText(ip_NO) & "' "
                        objOleComm.CommandText = sqlQueryString

                        Using drMaindata = objOleComm.ExecuteReader()
                            MaxDate.Load(drMaindata)
                        End Using

                        For Each rnMax As DataRow In MaxDate.Rows
                            Dim instdbno1 As String = ""

                            ' Each copied master gets a new serial for the current year and the
                            ' session hospital.
                            sqlQueryString = "select GEN_CANDIETBOOK_SLNO('" & DateTime.Now.Year & "', '" & SqlText(HttpContext.Current.Session("hoCode")) & "') from dual"
                            objOleComm.CommandText = sqlQueryString
                            ' Assigning the scalar to a String converts whatever value
                            ' GEN_CANDIETBOOK_SLNO returns into text.
                            instdbno1 = objOleComm.ExecuteScalar

                            sqlQueryString = " INSERT INTO dietbookingmast (PT_NO, "
                            sqlQueryString = sqlQueryString & "                             IP_NO, "
                            sqlQueryString = sqlQueryString & "                             DBD_DATE, "
                            sqlQueryString = sqlQueryString & "                             DB_SLNO, "
                            sqlQueryString = sqlQueryString & "                             DBD_CANDDATE, "
                            sqlQueryString = sqlQueryString & "                             US_CODE, "
                            sqlQueryString = sqlQueryString & "                             DBD_EDDATE , "
                            sqlQueryString = sqlQueryString & "                             DBC_CANCEL, "
                            sqlQueryString = sqlQueryString & "                             DBD_TODATE, "
                            sqlQueryString = sqlQueryString & "                             OU_CODE, "
                            sqlQueryString = sqlQueryString & "                             DBC_APPROVAL, "
                            sqlQueryString = sqlQueryString & "                             USC_APPROVED, "
                            sqlQueryString = sqlQueryString & "                             DMC_MHCODE, "
                            sqlQueryString = sqlQueryString & "                             DBC_DIETTYPE, "
                            sqlQueryString = sqlQueryString & "                             DBC_REMARKS, "
                            sqlQueryString = sqlQueryString & "                             DBC_DIETCHANGE, "
                            sqlQueryString = sqlQueryString & "                             NEEDDISPOSABLECONTAINER) "
                            ' INSERT ... SELECT copies the header of today's master. Only DBD_DATE
                            ' and DB_SLNO differ, and the source must still be active.
                            sqlQueryString = sqlQueryString & "   SELECT PT_NO, "
                            sqlQueryString = sqlQueryString & "          IP_NO, "
                            sqlQueryString = sqlQueryString & "          TO_DATE ('" & stopDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                            sqlQueryString = sqlQueryString & "          '" & SqlText(instdbno1) & "', "
                            sqlQueryString = sqlQueryString & "          DBD_CANDDATE, "
                            sqlQueryString = sqlQueryString & "          US_CODE, "
                            sqlQueryString = sqlQueryString & "          DBD_EDDATE , "
                            sqlQueryString = sqlQueryString & "          DBC_CANCEL, "
                            sqlQueryString = sqlQueryString & "          DBD_TODATE, "
                            sqlQueryString = sqlQueryString & "          OU_CODE, "
                            sqlQueryString = sqlQueryString & "          DBC_APPROVAL, "
                            sqlQueryString = sqlQueryString & "          USC_APPROVED, "
                            sqlQueryString = sqlQueryString & "          DMC_MHCODE, "
                            sqlQueryString = sqlQueryString & "          DBC_DIETTYPE, "
                            sqlQueryString = sqlQueryString & "          DBC_REMARKS, "
                            sqlQueryString = sqlQueryString & "          DBC_DIETCHANGE, "
                            sqlQueryString = sqlQueryString & "          NEEDDISPOSABLECONTAINER "
                            sqlQueryString = sqlQueryString & "     FROM dietbookingmast "
                            sqlQueryString = sqlQueryString & "    WHERE   NVL (dbc_cancel, 'N') = 'N' "
                            sqlQueryString = sqlQueryString & "          AND dbd_date = TO_DATE ('" & sysDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
                            sqlQueryString = sqlQueryString & "          AND DB_SLNO = '" & SqlText(rnMax("DB_SLNO")) & "'"
                            objOleComm.CommandText = sqlQueryString
                            Dim inst As Integer = objOleComm.ExecuteNonQuery()

                            sqlQueryString = " INSERT INTO dietbookingdetl (DB_SLNO, "
                            sqlQueryString = sqlQueryString & "                             DBC_TYPE, "
                            sqlQueryString = sqlQueryString & "                            DT_CODE, "
                            sqlQueryString = sqlQueryString & "                             DB_FICODE, "
                            sqlQueryString = sqlQueryString & "                            DBN_QTY, "
                            sqlQueryString = sqlQueryString & "                             DBC_CANCEL, "
                            sqlQueryString = sqlQueryString & "                             DBC_CANUSCODE, "
                            sqlQueryString = sqlQueryString & "                      DBN_ORDER, "
                            sqlQueryString = sqlQueryString & "                            DBD_CANCELDATE, "
                            sqlQueryString = sqlQueryString & "                          DBC_BILLED, "
                            sqlQueryString = sqlQueryString & "                         DB_DATE, "
                            sqlQueryString = sqlQueryString & "                        CS_CODE, "
                            sqlQueryString = sqlQueryString & "                           DDC_MHCODE, "
                            sqlQueryString = sqlQueryString & "                            DBC_CHARGEABLE) "
                            sqlQueryString = sqlQueryString & "   SELECT '" & SqlText(instdbno1) & "', "
                            sqlQueryString = sqlQueryString & "         DBC_TYPE, "
                            sqlQueryString = sqlQueryString & "          DT_CODE, "
                            sqlQueryString = sqlQueryString & "         DB_FICODE, "
                            sqlQueryString = sqlQueryString & "          DBN_QTY, "
                            sqlQueryString = sqlQueryString & "        DBC_CANCEL, "
                            sqlQueryString = sqlQueryString & "        DBC_CANUSCODE, "
                            sqlQueryString = sqlQueryString & "          DBN_ORDER, "
                            sqlQueryString = sqlQueryString & "          DBD_CANCELDATE, "
                            ' Copied items start unbilled, with DB_DATE set to today. Only person
                            ' type 'P' rows that are live or stopped are copied.
                            sqlQueryString = sqlQueryString & "          'N', "
                            sqlQueryString = sqlQueryString & "         TO_DATE (SYSDATE), "
                            sqlQueryString = sqlQueryString & "          CS_CODE, "
                            sqlQueryString = sqlQueryString & "          DDC_MHCODE, "
                            sqlQueryString = sqlQueryString & "          DBC_CHARGEABLE "
                            sqlQueryString = sqlQueryString & "     FROM dietbookingdetl "
                            sqlQueryString = sqlQueryString & "    WHERE (NVL (DBC_CANCEL, 'N') = 'N' OR DBC_STOP = 'Y') "
                            sqlQueryString = sqlQueryString & "          AND DB_SLNO = '" & SqlText(rnMax("DB_SLNO")) & "' AND DBC_TYPE='P'"
                            objOleComm.CommandText = sqlQueryString
                            Dim inst1 As Integer = objOleComm.ExecuteNonQuery()

                            ' Status restarts for each copied master, so the value returned
                            ' reflects the last master processed in this branch.
                            Status = ""

                            For Each _dietstopdto As InPatDietBookingDto In _DietStoppedlst

                                ' Only DTOs that name the original serial of the master just
                                ' copied are applied.
                                If _dietstopdto.DietBookSlNo = rnMax("DB_SLNO").ToString Then

                                    Dim DietBookOrders As New DataTable

                                    sqlQueryString = " SELECT DIETBOOKINGDETL.*  "
                                    sqlQueryString = sqlQueryString + "  FROM DIETBOOKINGDETL "
                                    sqlQueryString = sqlQueryString + " WHERE DB_SLNO = '" & SqlText(_dietstopdto.DietBookSlNo) & "'"
                                    ' The current state is read from the original row, identified
                                    ' by the DTO's serial and DBN_ORDER.
                                    sqlQueryString = sqlQueryString + " AND DBN_ORDER='" & SqlText(_dietstopdto.DBN_ORDER) & "'"

                                    objOleComm.CommandText = sqlQueryString

                                    Using drMaindata = objOleComm.ExecuteReader()
                                        DietBookOrders.Load(drMaindata)
                                    End Using

                                    ' The current DBC_STOP comes from the original row, but the
                                    ' change is written to the copy under instdbno1 with the same
                                    ' DBN_ORDER. Stopping also cancels the row and records the
                                    ' user and time; resuming clears both flags.
                                    If _dietstopdto.DBC_STOP = "Y" AndAlso DietBookOrders.Rows(0)("DBC_STOP") = "N" Then
                                        sqlQueryString = "UPDATE DIETBOOKINGDETL SET"
                                        sqlQueryString = sqlQueryString & " DBC_CANCEL='C',DBD_CANCELDATE=sysdate, DBC_CANUSCODE = '" & SqlText(HttpContext.Current.Session("UserCode")) & "',  DBC_STOP='Y',"
                                        sqlQueryString = sqlQueryString + " DBC_STOPUSER='" & SqlText(_dietstopdto.UserCode) & "',"
                                        sqlQueryString = sqlQueryString + " DBD_STOPDATE=sysdate "
                                        sqlQueryString = sqlQueryString + " where DB_SLNO = '" & SqlText(instdbno1) & "'"
                                        sqlQueryString = sqlQueryString + " AND DBN_ORDER='" & SqlText(_dietstopdto.DBN_ORDER) & "'"
                                    ElseIf _dietstopdto.DBC_STOP = "N" AndAlso DietBookOrders.Rows(0)("DBC_STOP") = "Y" Then
                                        sqlQueryString = "UPDATE DIETBOOKINGDETL SET"
                                        sqlQueryString = sqlQueryString & " DBC_CANCEL='N', DBC_STOP='N'"
                                        sqlQueryString = sqlQueryString + " where DB_SLNO = '" & SqlText(instdbno1) & "'"
                                        sqlQueryString = sqlQueryString + " AND DBN_ORDER='" & SqlText(_dietstopdto.DBN_ORDER) & "'"
                                    Else
                                        ' When no change is needed, Status becomes "None" unless
                                        ' an earlier DTO already produced "Success". "Success" is
                                        ' never downgraded.
                                        sqlQueryString = ""

                                        If Status <> "Success" Then
                                            Status = "None"
                                        End If

                                    End If

                                    ' Any statement built above marks the run as a success. For
                                    ' example, one DTO that asks to stop an item already stopped
                                    ' gives "None"; if a second stops a running item, the result
                                    ' becomes "Success".
                                    If sqlQueryString <> "" Then
                                        Status = "Success"
                                        objOleComm.CommandText = sqlQueryString
                                        objOleComm.ExecuteNonQuery()
                                    End If

                                End If

                            Next

                        Next

                    Else
                        ' Masters already exist on stopDate, so DTOs are applied in place. Only
                        ' DTOs whose serial equals one of those masters are applied; the rest are
                        ' skipped.
                        Status = ""
                        For Each rnTable As DataRow In TableDb_Slno.Rows

                            For Each _dietstopdto As InPatDietBookingDto In _DietStoppedlst

                                Dim DietBookOrders As New DataTable

                                sqlQueryString = " SELECT DIETBOOKINGDETL.*  "
                                sqlQueryString = sqlQueryString + "  FROM DIETBOOKINGDETL "
                                sqlQueryString = sqlQueryString + " WHERE DB_SLNO = '" & SqlText(_dietstopdto.DietBookSlNo) & "'"
                                sqlQueryString = sqlQueryString + " AND DBN_ORDER='" & SqlText(_dietstopdto.DBN_ORDER) & "'"

                                objOleComm.CommandText = sqlQueryString

                                Using drMaindata = objOleComm.ExecuteReader()
                                    DietBookOrders.Load(drMaindata)
                                End Using

                                ' The item row was read before this test, but the update runs only
                                ' for a DTO whose serial matches the found master.
                                If _dietstopdto.DietBookSlNo = rnTable("DB_SLNO").ToString Then
                                    If _dietstopdto.DBC_STOP = "Y" AndAlso DietBookOrders.Rows(0)("DBC_STOP") = "N" Then
                                        sqlQueryString = "UPDATE DIETBOOKINGDETL SET"
                                        sqlQueryString = sqlQueryString & " DBC_CANCEL='C',DBD_CANCELDATE=sysdate, DBC_CANUSCODE = '" & SqlText(HttpContext.Current.Session("UserCode")) & "',  DBC_STOP='Y',"
                                        sqlQueryString = sqlQueryString + " DBC_STOPUSER='" & SqlText(_dietstopdto.UserCode) & "',"
                                        sqlQueryString = sqlQueryString + " DBD_STOPDATE=sysdate "
                                        sqlQueryString = sqlQueryString + " where DB_SLNO = '" & SqlText(_dietstopdto.DietBookSlNo) & "'"
                                        sqlQueryString = sqlQueryString + " AND DBN_ORDER='" & SqlText(_dietstopdto.DBN_ORDER) & "'"
                                    ElseIf _dietstopdto.DBC_STOP = "N" AndAlso DietBookOrders.Rows(0)("DBC_STOP") = "Y" Then
                                        sqlQueryString = "UPDATE DIETBOOKINGDETL SET"
                                        sqlQueryString = sqlQueryString & " DBC_CANCEL='N', DBC_STOP='N'"
                                        sqlQueryString = sqlQueryString + " where DB_SLNO = '" & SqlText(_dietstopdto.DietBookSlNo) & "'"
                                        sqlQueryString = sqlQueryString + " AND DBN_ORDER='" & SqlText(_dietstopdto.DBN_ORDER) & "'"
                                    Else
                                        sqlQueryString = ""

                                        If Status <> "Success" Then
                                            Status = "None"
                                        End If

                                    End If

                                    If sqlQueryString <> "" Then
                                        Status = "Success"
                                        objOleComm.CommandText = sqlQueryString
                                        objOleComm.ExecuteNonQuery()
                                    End If

                                End If
                            Next
                        Next
                    End If

                Else
                    ' When stopDate is today, every DTO is applied directly to its own serial,
                    ' with no date check.
                    Status = ""

                    For Each _dietstopdto As InPatDietBookingDto In _DietStoppedlst

                        Dim DietBookOrders As New DataTable

                        sqlQueryString = " SELECT DIETBOOKINGDETL.*  "
                        sqlQueryString = sqlQueryString + "  FROM DIETBOOKINGDETL "
                        sqlQueryString = sqlQueryString + " WHERE DB_SLNO = '" & SqlText(_dietstopdto.DietBookSlNo) & "'"
                        sqlQueryString = sqlQueryString + " AND DBN_ORDER='" & SqlText(_dietstopdto.DBN_ORDER) & "'"

                        objOleComm.CommandText = sqlQueryString

                        Using drMaindata = objOleComm.ExecuteReader()
                            DietBookOrders.Load(drMaindata)
                        End Using

                        If _dietstopdto.DBC_STOP = "Y" AndAlso DietBookOrders.Rows(0)("DBC_STOP") = "N" Then
                            sqlQueryString = "UPDATE DIETBOOKINGDETL SET"
                            ' The stop records who cancelled the row from the session and who
                            ' stopped it from the DTO's UserCode, both stamped with sysdate.
                            sqlQueryString = sqlQueryString & " DBC_CANCEL='C',DBD_CANCELDATE=sysdate, DBC_CANUSCODE = '" & SqlText(HttpContext.Current.Session("UserCode")) & "',  DBC_STOP='Y',"
                            sqlQueryString = sqlQueryString + " DBC_STOPUSER='" & SqlText(_dietstopdto.UserCode) & "',"
                            sqlQueryString = sqlQueryString + "DBD_STOPDATE=sysdate "
                            sqlQueryString = sqlQueryString + " where DB_SLNO = '" & SqlText(_dietstopdto.DietBookSlNo) & "'"
                            sqlQueryString = sqlQueryString + " AND DBN_ORDER='" & SqlText(_dietstopdto.DBN_ORDER) & "'"
                        ElseIf _dietstopdto.DBC_STOP = "N" AndAlso DietBookOrders.Rows(0)("DBC_STOP") = "Y" Then
                            sqlQueryString = "UPDATE DIETBOOKINGDETL SET"
                            sqlQueryString = sqlQueryString & " DBC_CANCEL='N',DBC_STOP='N'"
                            sqlQueryString = sqlQueryString + " where DB_SLNO = '" & SqlText(_dietstopdto.DietBookSlNo) & "'"
                            sqlQueryString = sqlQueryString + " AND DBN_ORDER='" & SqlText(_dietstopdto.DBN_ORDER) & "'"
                        Else
                            sqlQueryString = ""

                            If Status <> "Success" Then
                                Status = "None"
                            End If

                        End If

                        If sqlQueryString <> "" Then
                            Status = "Success"
                            objOleComm.CommandText = sqlQueryString
                            objOleComm.ExecuteNonQuery()
                        End If

                    Next

                End If

            Else
                ' With no stopDate the handling matches the today branch, except that stopping
                ' does not record DBC_CANUSCODE.
                Status = ""

                For Each _dietstopdto As InPatDietBookingDto In _DietStoppedlst

                    Dim DietBookOrders As New DataTable

                    sqlQueryString = " SELECT DIETBOOKINGDETL.*  "
                    sqlQueryString = sqlQueryString + "  FROM DIETBOOKINGDETL "
                    sqlQueryString = sqlQueryString + " WHERE DB_SLNO = '" & SqlText(_dietstopdto.DietBookSlNo) & "'"
                    sqlQueryString = sqlQueryString + " AND DBN_ORDER='" & SqlText(_dietstopdto.DBN_ORDER) & "'"

                    objOleComm.CommandText = sqlQueryString

                    Using drMaindata = objOleComm.ExecuteReader()
                        DietBookOrders.Load(drMaindata)
                    End Using

                    If _dietstopdto.DBC_STOP = "Y" AndAlso DietBookOrders.Rows(0)("DBC_STOP") = "N" Then
                        sqlQueryString = "UPDATE DIETBOOKINGDETL SET"
                        sqlQueryString = sqlQueryString & " DBC_CANCEL='C',DBD_CANCELDATE=sysdate, DBC_STOP='Y',"
                        sqlQueryString = sqlQueryString + " DBC_STOPUSER='" & SqlText(_dietstopdto.UserCode) & "',"
                        sqlQueryString = sqlQueryString + "DBD_STOPDATE=sysdate "
                        sqlQueryString = sqlQueryString + " where DB_SLNO = '" & SqlText(_dietstopdto.DietBookSlNo) & "'"
                        sqlQueryString = sqlQueryString + " AND DBN_ORDER='" & SqlText(_dietstopdto.DBN_ORDER) & "'"
                    ElseIf _dietstopdto.DBC_STOP = "N" AndAlso DietBookOrders.Rows(0)("DBC_STOP") = "Y" Then
                        sqlQueryString = "UPDATE DIETBOOKINGDETL SET"
                        sqlQueryString = sqlQueryString & " DBC_CANCEL='N',DBC_STOP='N'"
                        sqlQueryString = sqlQueryString + " where DB_SLNO = '" & SqlText(_dietstopdto.DietBookSlNo) & "'"
                        sqlQueryString = sqlQueryString + " AND DBN_ORDER='" & SqlText(_dietstopdto.DBN_ORDER) & "'"
                    Else
                        sqlQueryString = ""

                        If Status <> "Success" Then
                            Status = "None"
                        End If

                    End If

                    If sqlQueryString <> "" Then
                        Status = "Success"
                        objOleComm.CommandText = sqlQueryString
                        objOleComm.ExecuteNonQuery()
                    End If

                Next

            End If

            ' A non-empty drcslno marks that dietrequest as stopped ('S'), with the session user
            ' and the current time.
            If drcslno <> "" Then
                Dim upSql As String = ""

                upSql = " UPDATE "
                upSql = upSql & "  dietrequest "
                upSql = upSql & " SET "
                upSql = upSql & "  DRC_REQSTATUS = 'S',"
                upSql = upSql & "   DRC_STOPEDUSCODE = '" & SqlText(HttpContext.Current.Session("UserCode")) & "',"
                upSql = upSql & "  DRD_STOPEDDATE = sysdate "
                upSql = upSql & "  WHERE "
                upSql = upSql & "  DRC_SLNO = '" & SqlText(drcslno) & "'"
                objOleComm.CommandText = upSql
                objOleComm.ExecuteNonQuery()
            End If
            objtrans.Commit()
            ' Status is returned only after the commit succeeds. It is "" when the list was empty
            ' or when no DTO matched a found serial.
            Return Status

        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Any exception undoes every copy and change made in this call, and "Error" is
            ' returned in place of a status.
            If objtrans IsNot Nothing Then objtrans.Rollback()
            Return "Error"
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function
    Public Function GenDietBookSlNo(ByVal _dietBoolingDto As InPatDietBookingDto) As String

        ' Returns the next booking serial for the DTO's hospital and the current year, straight
        ' from GEN_CANDIETBOOK_SLNO. It runs outside any transaction and returns Nothing after
        ' logging a failure.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection


            ' The year is taken from the web server's clock and passed quoted, the same way the
            ' insert methods pass it.
            sqlQueryString = "SELECT GEN_CANDIETBOOK_SLNO('" & DateTime.Now.Year & "','" & SqlText(_dietBoolingDto.HospitalCode) & "') from dual"
            objOleComm.CommandText = sqlQueryString
            Dim dietPreBookSlNo As String = objOleComm.ExecuteScalar
            Return dietPreBookSlNo
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                             Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                         & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                          & " , Exception: " & ex.Message _
                                            & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                            & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get Diet Booked Dates
    ''' </summary>
    ''' <param name="_dietBookDto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getDietBookedDates(ByVal _dietBookDto As InPatDietBookingDto) As DataTable

        ' Lists the DBD_DATE of active masters from today onward. Patient number and serial filter
        ' the list when non-empty; with both empty it returns every active date from today on
        ' across all patients.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            sqlQueryString = "SELECT "
            sqlQueryString = sqlQueryString & " DBD_DATE BookedDate"
            sqlQueryString = sqlQueryString & " FROM DIETBOOKINGMAST "
            sqlQueryString = sqlQueryString & " WHERE nvl(DIETBOOKINGMAST.dbc_cancel,'N')='N' "
            If (_dietBookDto.PatientNo.Length > 0) Then
                sqlQueryString = sqlQueryString + " AND PT_NO='" & SqlText(_dietBookDto.PatientNo) & "'"
            End If

            If (_dietBookDto.DietBookSlNo.Length > 0) Then
                sqlQueryString = sqlQueryString + " AND DB_SLNO='" & SqlText(_dietBookDto.DietBookSlNo) & "'"
            End If
            ' trunc(sysdate) is midnight today, so a master dated today is included.
            sqlQueryString = sqlQueryString & " AND dbd_date >= trunc(sysdate)"
            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get Diet Booked Summary Content(Booked List)
    ''' </summary>
    ''' <param name="_dietBookDto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getDietBookedSummary(ByVal _dietBookDto As InPatDietBookingDto, Optional ByVal personType As String = "") As DataTable


        ' Builds a patient's booking list: active masters with ward name and diet group, newest
        ' first. Masters that have no live content are then removed from the result.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim SqlIsAvailString As String = ""
        Dim MainTable As New DataTable
        Dim ChckFood As String = ""
        Dim Deleterow As Boolean = False

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            sqlQueryString = "SELECT"
            ' RowSlno numbers rows by serial descending, independently of the final ORDER BY. For
            ' example, serials 12 and 15 get 2 and 1.
            sqlQueryString = sqlQueryString + " ROW_NUMBER() OVER(ORDER BY DIETBOOKINGMAST.DB_SLNO DESC) as RowSlno,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.PT_NO PatNo,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.IP_NO IpNo,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DBD_DATE BookedFromDate,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DB_SLNO DietSlno,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DBD_CANDDATE DietCancelDate,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.US_CODE UserCode,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DBC_CANCEL DietCancel,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DBD_TODATE BookedToDate,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.OU_CODE OutletCode,"
            sqlQueryString = sqlQueryString + " nvl(DIETBOOKINGMAST.DBC_APPROVAL,'N') DietApprovel,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.USC_APPROVED UserApproved,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.NEEDDISPOSABLECONTAINER Container,"
            sqlQueryString = sqlQueryString + " nvl(DIETBOOKINGMAST.DBC_DIETTYPE,'V') DietType,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DBC_REMARKS DietRemark,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DMC_MHCODE HosCode,"
            sqlQueryString = sqlQueryString + " nvl(DIETBOOKINGMAST.NEEDDISPOSABLECONTAINER,'N') Disposable,"
            sqlQueryString = sqlQueryString + " nvl(DIETBOOKINGMAST.DBC_DIETCHANGE,'N') DietChanged, "
            sqlQueryString = sqlQueryString + " nvl(DIETBOOKINGMAST.DBN_TOTALCALORY,'') TotalCalorie,"
            ' The group description comes from group-only item rows, which have no diet type, no
            ' food item and are not cancelled. MAX picks one when there are several and gives NULL
            ' when there are none.
            sqlQueryString = sqlQueryString + "(SELECT MAX(DIETGROUP.DGC_DESC) FROM DIETBOOKINGDETL,DIETGROUP WHERE DIETBOOKINGDETL.DG_CODE=DIETGROUP.DG_CODE AND DIETBOOKINGDETL.DB_SLNO=DIETBOOKINGMAST.DB_SLNO AND   dt_code is null and db_ficode is null and nvl(dbc_cancel,'N')='N' ) DGC_DESC, "
            sqlQueryString = sqlQueryString + " nurstation.nsc_desc Ward "
            sqlQueryString = sqlQueryString + " FROM DIETBOOKINGMAST, bed, nurstation "
            sqlQueryString = sqlQueryString + " WHERE nvl(DIETBOOKINGMAST.dbc_cancel,'N')='N'"
            If (_dietBookDto.InPatNo.Length > 0) Then
                sqlQueryString = sqlQueryString + " AND  IP_NO='" & SqlText(_dietBookDto.InPatNo) & "'"
            End If
            ' With personType set, the given serial is excluded rather than selected, so the list
            ' shows the patient's other bookings.
            If (_dietBookDto.DietBookSlNo.Length > 0 AndAlso personType <> "") Then
                sqlQueryString = sqlQueryString + " AND  DIETBOOKINGMAST.DB_SLNO <> '" & SqlText(_dietBookDto.DietBookSlNo) & "'"
            ElseIf (_dietBookDto.DietBookSlNo.Length > 0) Then
                sqlQueryString = sqlQueryString + " AND  DIETBOOKINGMAST.DB_SLNO='" & SqlText(_dietBookDto.DietBookSlNo) & "'"
            End If
            ' (+) makes bed and nurstation outer joins, so masters without a bed or ward still
            ' appear, with an empty Ward.
            sqlQueryString = sqlQueryString + " AND  DIETBOOKINGMAST.BD_CODE = bed.BD_CODE(+) "
            sqlQueryString = sqlQueryString + " AND  bed.NS_CODE= nurstation.NS_CODE(+) "
            sqlQueryString = sqlQueryString + " ORDER BY BOOKEDFROMDATE DESC,DIETSLNO desc "
            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using

            ' Each listed master is checked for content with one count query per row, run on the
            ' same open connection.
            If MainTable.Rows.Count > 0 Then
                For Each row As DataRow In MainTable.Rows
                    SqlIsAvailString = "SELECT COUNT(DB_SLNO) CNT FROM DIETBOOKINGDETL"
                    SqlIsAvailString = SqlIsAvailString + " WHERE     NVL (DIETBOOKINGDETL.DBC_CANCEL, 'N') = 'N'"
                    SqlIsAvailString = SqlIsAvailString + " AND DIETBOOKINGDETL.DB_SLNO = '" & SqlText(row("DietSlno").ToString) & "'"
                    ' With personType set, only rows that carry a diet type or a food item are
                    ' counted, so a master holding only group rows is treated as empty.
                    If (personType <> "") Then
                        SqlIsAvailString = SqlIsAvailString + " AND (DT_CODE is not null or DB_FICODE is not null) "
                    End If
                    objOleComm.CommandText = SqlIsAvailString
                    ChckFood = objOleComm.ExecuteScalar()

                    ' A master with no counted rows and an empty remark is removed; a remark alone
                    ' keeps it. For example, a count of 0 with remark "" is deleted, while a count
                    ' of 0 with remark "soft" stays.
                    If (Convert.ToInt32(ChckFood) = 0 AndAlso row("DietRemark").ToString = "") Then
                        ' Rows filled by Load are Unchanged, so Delete only marks them Deleted and
                        ' leaves the collection intact during the loop. AcceptChanges below then
                        ' removes them.
                        row.Delete()
                    End If
                Next
                MainTable.AcceptChanges()
            End If

            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get Patient Day Diet List
    ''' </summary>
    ''' <param name="_dietBookDto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPatientDayDietList(ByVal _dietBookDto As InPatDietBookingDto, Optional ByVal DietListType As String = "A", Optional ByVal Billed As String = "A", Optional ByVal CallFrom As String = "") As DataTable

        ' Returns the item rows of one booking, or of every booking when DietBookSlNo is empty,
        ' with diet, food and supply time descriptions. Rows are ordered by supply time rank.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable
        Dim ChckFood As String = ""
        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            sqlQueryString = " SELECT"
            sqlQueryString = sqlQueryString + " ROW_NUMBER() OVER(ORDER BY DIETBOOKINGDETL.DBN_ORDER) as RowSlno,"
            ' RowSlno and DefaultCount carry the same numbering by DBN_ORDER, assigned before the
            ' final sort, so they can appear out of sequence in the result.
            sqlQueryString = sqlQueryString + " ROW_NUMBER() OVER(ORDER BY DIETBOOKINGDETL.DBN_ORDER) as DefaultCount,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DB_SLNO DietSlno,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DBC_TYPE DietPersonType,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DT_CODE DietCode,"
            sqlQueryString = sqlQueryString + " DIETTYPE.DTC_DESC DietDesc,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DB_FICODE ExtraFoodCode,"
            sqlQueryString = sqlQueryString + " FOODITEM.FIC_DESC FdDesc,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DBN_QTY Qty,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DBC_CANCEL DietCancel,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DBN_ORDER DietOrder,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DBD_CANCELDATE DietCancelDate,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DBC_BILLED DietIfBilled,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DB_DATE DietBookedDate,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.CS_CODE SupplyTimeCode,"
            sqlQueryString = sqlQueryString + " CANSUPPLYTIME.CSC_Desc SuplyTime,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DDC_MHCODE HocCode,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DBC_CHARGEABLE DiatChargable,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.Dbc_ItemRemarks ItemRemarks "
            sqlQueryString = sqlQueryString + " FROM DIETBOOKINGDETL,DIETTYPE,FOODITEM,CANSUPPLYTIME"
            sqlQueryString = sqlQueryString + " WHERE"
            ' From the booking screen ("DIETBOOK"), stopped items are kept even though stopping
            ' cancels them; other callers see only live items.
            If CallFrom = "DIETBOOK" Then
                sqlQueryString = sqlQueryString + "  (NVL (DIETBOOKINGDETL.DBC_CANCEL, 'N') = 'N' OR DIETBOOKINGDETL.DBC_STOP = 'Y')"
            Else
                sqlQueryString = sqlQueryString + " nvl(DIETBOOKINGDETL.DBC_CANCEL,'N')='N'"
            End If

            If (_dietBookDto.DietBookSlNo.Length > 0) Then
                sqlQueryString = sqlQueryString + " AND DIETBOOKINGDETL.DB_SLNO ='" & SqlText(_dietBookDto.DietBookSlNo) & "' "
            End If
            ' Billed "Y" or "N" filters on DBC_BILLED, counting NULL as 'N'. Any other value,
            ' including the default "A", adds no billing filter.
            If Billed = "Y" Then
                sqlQueryString = sqlQueryString + " AND nvl(DIETBOOKINGDETL.DBC_BILLED,'N') ='Y' "
            ElseIf Billed = "N" Then
                sqlQueryString = sqlQueryString + " AND nvl(DIETBOOKINGDETL.DBC_BILLED,'N') ='N' "
            End If
            ' DietListType "D" keeps diet-type rows and "E" keeps food item rows; any other value
            ' keeps both.
            If DietListType = "D" Then
                sqlQueryString = sqlQueryString + " AND DIETBOOKINGDETL.DT_CODE is not null  "
            ElseIf DietListType = "E" Then
                sqlQueryString = sqlQueryString + " AND DIETBOOKINGDETL.DB_FICODE is not null  "
            End If
            ' The outer joins keep rows that lack a diet type, food item or supply time; their
            ' descriptions come back as NULL.
            sqlQueryString = sqlQueryString + " AND DIETBOOKINGDETL.DT_CODE = DIETTYPE.DT_CODE(+)"
            sqlQueryString = sqlQueryString + " AND DIETBOOKINGDETL.DB_FICODE = FOODITEM.FI_CODE(+)"
            sqlQueryString = sqlQueryString + " AND DIETBOOKINGDETL.CS_CODE = CANSUPPLYTIME.CS_CODE(+) order by CANSUPPLYTIME.CSC_RANK asc"
            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function
    Public Function GetPatientDietOnDate(ByVal _dietBookDto As InPatDietBookingDto) As DataTable

        ' Lists the items of a patient's bookings, excluding those cancelled with 'C', together
        ' with the master's patient fields and start date. It can be limited to one booked date.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            sqlQueryString = " SELECT "
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DB_SLNO DietSlno,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DBC_TYPE DietPersonType,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DT_CODE DietCode,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DB_FICODE ExtraFoodCode,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.CS_CODE SupplyTimeCode,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.PT_NO PatNo,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.IP_NO IpNo,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DBD_DATE BookedFromDate"
            sqlQueryString = sqlQueryString + " FROM DIETBOOKINGMAST,DIETBOOKINGDETL"
            sqlQueryString = sqlQueryString + " WHERE DIETBOOKINGDETL.DB_SLNO=DIETBOOKINGMAST.DB_SLNO"
            sqlQueryString = sqlQueryString + " AND DIETBOOKINGDETL.DBC_CANCEL!='C' "
            If (_dietBookDto.InPatNo.Length > 0) Then
                sqlQueryString = sqlQueryString + " AND DIETBOOKINGMAST.IP_NO='" & SqlText(_dietBookDto.InPatNo) & "'"
            End If
            If (_dietBookDto.PatientNo.Length > 0) Then
                sqlQueryString = sqlQueryString + " AND DIETBOOKINGMAST.PT_NO='" & SqlText(_dietBookDto.PatientNo) & "'"
            End If

            ' chkDateDiet only acts as a switch: any non-empty value adds the date filter, and the
            ' date compared is BookedDate.
            If _dietBookDto.chkDateDiet.Length > 0 Then
                sqlQueryString = sqlQueryString + " AND DIETBOOKINGMAST.DBD_DATE=to_date('" & _dietBookDto.BookedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
            End If

            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Get Diet Pending List
    ''' </summary>
    ''' <param name="PatientNumber"></param>
    ''' <param name="IPNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getDietPendingList(Optional ByVal PatientNumber As String = "", Optional ByVal IPNumber As String = "") As DataTable


        ' Billed, active, unmarked diet rows with patient name, sex and age, sorted by supply
        ' time. An empty PatientNumber or IPNumber adds no filter on it. The inner
        ' joins drop rows that lack a diet type, supply time, salutation or admission.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable


        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection

            sqlQueryString = "   SELECT  "
            sqlQueryString = sqlQueryString + "DIETBOOKINGMAST.PT_NO,"
            sqlQueryString = sqlQueryString + "DIETBOOKINGMAST.DB_SLNO,"
            sqlQueryString = sqlQueryString + "DIETBOOKINGMAST.IP_NO,"
            sqlQueryString = sqlQueryString + "DIETBOOKINGDETL.DBN_ORDER,"
            sqlQueryString = sqlQueryString + "DIETBOOKINGDETL.DBC_TYPE, "
            sqlQueryString = sqlQueryString + "DIETBOOKINGDETL.CS_CODE,"
            sqlQueryString = sqlQueryString + " DIETTYPE.DTC_DESC, "
            sqlQueryString = sqlQueryString + "DIETTYPE.DT_CODE, "
            sqlQueryString = sqlQueryString + " CANSUPPLYTIME.CSC_DESC, "
            sqlQueryString = sqlQueryString + "CANSUPPLYTIME.CSN_TIME,"
            ' The name is built from the salutation alias with its dots removed, then a dot and a
            ' space, then the patient name, all in initcap. For example, alias MRS. with a name in
            ' capitals gives Mrs. followed by the name with initial capitals.
            sqlQueryString = sqlQueryString + " initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || IPADMISS.PTC_PTNAME) PTC_PTNAME ,"

            ' DECODE maps the sex codes M, F, T and O to words, and any other code to 'Other'.
            sqlQueryString = sqlQueryString + "  DECODE(IPADMISS.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')as PTC_SEX,"
            sqlQueryString = sqlQueryString + "   IPADMISS.PTN_YEARAGE,"
            sqlQueryString = sqlQueryString + "   IPADMISS.PTN_MONTHAGE,"
            sqlQueryString = sqlQueryString + "   IPADMISS.PTN_DAYAGE "

            sqlQueryString = sqlQueryString + "   FROM DIETBOOKINGMAST, DIETBOOKINGDETL, DIETTYPE, CANSUPPLYTIME,SALUTATION, IPADMISS"
            sqlQueryString = sqlQueryString + "    WHERE(DIETBOOKINGDETL.DB_SLNO = DIETBOOKINGMAST.DB_SLNO)"
            sqlQueryString = sqlQueryString + " AND DIETBOOKINGDETL.DT_CODE = DIETTYPE.DT_CODE"
            sqlQueryString = sqlQueryString + " AND nvl(DIETBOOKINGDETL.DBC_CANCEL,'N')='N'"
            sqlQueryString = sqlQueryString + " AND IPADMISS.SA_CODE = SALUTATION.SA_CODE"
            sqlQueryString = sqlQueryString + "  AND DIETBOOKINGDETL.DBC_BILLED='Y' "
            sqlQueryString = sqlQueryString + "  AND DIETBOOKINGDETL.CS_CODE=CANSUPPLYTIME.CS_CODE"
            sqlQueryString = sqlQueryString + "  AND DIETBOOKINGMAST.IP_No=IPADMISS.IP_No"

            'billed and not display on nurses servery
            sqlQueryString = sqlQueryString + "     and DIETBOOKINGDETL.DBC_MARK is null"
            If PatientNumber.Length > 0 Then
                sqlQueryString = sqlQueryString + "   and DIETBOOKINGMAST.PT_NO='" & SqlText(PatientNumber) & "' "
            End If
            If Not String.IsNullOrEmpty(IPNumber) Then
                ' The IP number is bound through a positional ? parameter. It is the only
                ' parameter on this command, so its position always matches its placeholder.
                sqlQueryString = sqlQueryString + "   and DIETBOOKINGMAST.IP_NO=? "
                objOleComm.Parameters.AddWithValue("?", IPNumber)
            End If

            sqlQueryString = sqlQueryString + "    ORDER BY CANSUPPLYTIME.CSN_TIME"

            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' For updating marked by and marked date
    ''' </summary>
    ''' <param name="_DietPendingDto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateDietRequest(ByVal _DietPendingDto As List(Of DietItem)) As Boolean
        ' Writes the mark flag, mark user, mark date and item remark for each given item, all in
        ' one transaction. Each row is located by the item's ListDbSlno and DietBookOrders.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim objtrans As OleDbTransaction
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable
        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            objtrans = objOleConnection.BeginTransaction
            objOleComm.Transaction = objtrans

            Dim i As Integer = 0

            ' Items are read through the counter i rather than the loop variable. i starts at 0
            ' and steps once per pass, so both refer to the same item.
            For Each _DietPendingDto1 As DietItem In _DietPendingDto
                sqlQueryString = "UPDATE DIETBOOKINGDETL SET"
                sqlQueryString = sqlQueryString & " DBC_MARK = '" & SqlText(_DietPendingDto.Item(i).DietMark) & "',"
                sqlQueryString = sqlQueryString & " DBC_MARK_USER = '" & SqlText(_DietPendingDto.Item(i).DietMarkUser) & "',"
                ' Only the date part of DietMarkDate is stored; the time of day is dropped before
                ' formatting.
                sqlQueryString = sqlQueryString & "  DBC_MARK_DATE =  to_date('" & _DietPendingDto.Item(i).DietMarkDate.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',' DD/MM/YYYY'),"
                sqlQueryString = sqlQueryString & " Dbc_ItemRemarks='" & SqlText(_DietPendingDto.Item(i).ItemRemarks) & "'"
                sqlQueryString = sqlQueryString & " where DB_SLNO = '" & SqlText(_DietPendingDto.Item(i).ListDbSlno) & "'"
                sqlQueryString = sqlQueryString & " AND DBN_ORDER='" & SqlText(_DietPendingDto.Item(i).DietBookOrders) & "'"
                objOleComm.CommandText = sqlQueryString
                objOleComm.ExecuteNonQuery()
                i = i + 1
            Next
            ' All marks are committed together; a failure on any item rolls back the ones before
            ' it.
            objtrans.Commit()
            Return True

        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If objtrans IsNot Nothing Then objtrans.Rollback()
            Return False

        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try

    End Function

    Public Function GetPresetDailyDietList() As DataTable

        ' Returns every active preset daily diet from DAILYDIET. A NULL status counts as inactive.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            sqlQueryString = " SELECT"
            sqlQueryString = sqlQueryString + " DAILYDIET.DDC_CODE,"
            sqlQueryString = sqlQueryString + " DAILYDIET.DDC_DESCRIPTION,"
            sqlQueryString = sqlQueryString + " DAILYDIET.DDC_STATUS,"
            sqlQueryString = sqlQueryString + " DAILYDIET.US_CODE,"
            sqlQueryString = sqlQueryString + " DAILYDIET.DDD_EDDATE,"
            sqlQueryString = sqlQueryString + " DAILYDIET.DDC_ALIAS"
            sqlQueryString = sqlQueryString + " FROM DAILYDIET"
            sqlQueryString = sqlQueryString + " WHERE nvl(DAILYDIET.DDC_STATUS,'N')='Y'"
            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable

        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try

    End Function
    Public Function GetPresetDailyDietDetails(ByVal DailyDietCode As String) As DataTable

        ' Expands a preset into pairs of diet type and supply time. It goes through the DIETCOMP
        ' components that DAILYDIETDETAIL lists for DailyDietCode, keeping only active components.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            sqlQueryString = " SELECT "
            sqlQueryString = sqlQueryString + " DIETCOMP.DT_CODE DietCode,"
            sqlQueryString = sqlQueryString + " DIETTYPE.DTC_DESC DietDesc,"
            sqlQueryString = sqlQueryString + " DIETCOMP.CS_CODE SuplyCode,"
            sqlQueryString = sqlQueryString + " CANSUPPLYTIME.CSN_TIME SuplyTime,"
            sqlQueryString = sqlQueryString + " CANSUPPLYTIME.CSC_DESC SuplyTimDesc"
            sqlQueryString = sqlQueryString + " FROM DIETCOMP,CANSUPPLYTIME,DIETTYPE"
            sqlQueryString = sqlQueryString + " WHERE nvl(DIETCOMP.DCC_STATUS,'N')='Y'"
            sqlQueryString = sqlQueryString + " AND DIETCOMP.DT_CODE=DIETTYPE.DT_CODE"
            sqlQueryString = sqlQueryString + " AND DIETCOMP.CS_CODE=CANSUPPLYTIME.CS_CODE"
            ' The IN subquery allows a preset that names several components; each matching
            ' component contributes one row.
            sqlQueryString = sqlQueryString + " AND DIETCOMP.DC_CODE IN (SELECT DC_CODE FROM DAILYDIETDETAIL WHERE DDC_CODE='" + SqlText(DailyDietCode) + "')"
            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable

        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function

#End Region

#Region "DIET REQUEST"

    ''' <summary>
    ''' Get Diet Summary of Patient based on Admission date and Discharge date
    ''' </summary>
    ''' <param name="_dietBookDto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDietSummaryOfPatientByDates(ByVal _dietBookDto As InPatDietBookingDto) As DataTable

        ' Returns the active masters whose DBD_DATE lies between BookedDate and BookedToDate, both
        ' ends included. It can be limited to one IP number.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection

            'Get the diet summary of patient 

            sqlQueryString = "SELECT"
            sqlQueryString = sqlQueryString + " ROW_NUMBER() OVER(ORDER BY DIETBOOKINGMAST.DB_SLNO DESC) as RowSlno,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.PT_NO PatNo,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.IP_NO IpNo,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DBD_DATE BookedFromDate,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DB_SLNO DietSlno,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DBD_CANDDATE DietCancelDate,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.US_CODE UserCode,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DBC_CANCEL DietCancel,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DBD_TODATE BookedToDate,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.OU_CODE OutletCode,"
            sqlQueryString = sqlQueryString + " nvl(DIETBOOKINGMAST.DBC_APPROVAL,'N') DietApprovel,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.USC_APPROVED UserApproved,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.NEEDDISPOSABLECONTAINER Container,"
            sqlQueryString = sqlQueryString + " nvl(DIETBOOKINGMAST.DBC_DIETTYPE,'V') DietType,"
            sqlQueryString = sqlQueryString + " nvl(DIETBOOKINGMAST.DBN_TOTALCALORY,'') TotalCalorie, "
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DBC_REMARKS DietRemark,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DMC_MHCODE HosCode"
            sqlQueryString = sqlQueryString + " FROM DIETBOOKINGMAST"
            sqlQueryString = sqlQueryString + " WHERE nvl(DIETBOOKINGMAST.dbc_cancel,'N')='N'"
            If (_dietBookDto.InPatNo.Length > 0) Then
                sqlQueryString = sqlQueryString + " AND  IP_NO='" & SqlText(_dietBookDto.InPatNo) & "'"
            End If
            ' Both bounds are sent as dd/MM/yyyy dates at midnight, so BETWEEN compares from the
            ' start of the first day to the start of the last day.
            sqlQueryString = sqlQueryString + " AND  DBD_DATE BETWEEN  to_date('" & _dietBookDto.BookedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sqlQueryString = sqlQueryString + " AND  to_date('" & _dietBookDto.BookedToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' For retrieving NPO, Restart, Previous Diet.
    ''' </summary>
    ''' <param name="_Ipno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSpecialDietStatus(ByVal _Ipno As String) As DataTable

        ' Reads the NPO, restart and previous diet columns of the IP number's latest non-cancelled
        ' SPECIALDIET row, the one with the highest sd_slno. An IP number with no such row gives
        ' an empty table.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""

        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection

            sqlQueryString = " SELECT sdc_npo, sdc_restart, sdc_prevdiet "
            sqlQueryString = sqlQueryString + "  FROM specialdiet "
            sqlQueryString = sqlQueryString + " WHERE sd_slno = "
            sqlQueryString = sqlQueryString + "          (SELECT MAX (sd_slno) "
            sqlQueryString = sqlQueryString + "             FROM specialdiet "
            sqlQueryString = sqlQueryString + "            WHERE ip_no = '" & SqlText(_Ipno) & "' AND NVL (sdc_cancel, 'N') = 'N') "

            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' insert NPO for Restart...........
    ''' </summary>
    ''' <param name="_NPODto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveRestart(ByVal _NPODto As NPODto) As Boolean
        ' Adds one SPECIALDIET row with the caller's NPO and restart flags, the previous diet from
        ' GetPrevDiet and the session user. The transaction holds just this insert.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim objtrans As OleDbTransaction
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable
        Dim sp_sql As String = ""
        Dim sp_max_sql As String = ""
        Dim sp_slno As String = ""

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            objtrans = objOleConnection.BeginTransaction
            objOleComm.Transaction = objtrans


            sp_max_sql = " select GEN_SPECIALDIET_SLNO(" & DateTime.Today.Year & ") from dual "
            objOleComm.CommandText = sp_max_sql
            Dim SpSlnoResult As Object = objOleComm.ExecuteScalar()
            sp_slno = IIf(IsDBNull(SpSlnoResult), "", SpSlnoResult)
            ' GetPrevDiet is read before the insert, through its own connection, so it reflects
            ' the patient's committed bookings.
            sp_sql = GetPrevDiet(_NPODto.IP_NO)
            With _NPODto
                sp_max_sql = " INSERT INTO SPECIALDIET ( "
                sp_max_sql = sp_max_sql & "                         SDC_NPO, "
                sp_max_sql = sp_max_sql & "                         SDC_RESTART, "
                sp_max_sql = sp_max_sql & "                         SDC_PREVDIET, "
                sp_max_sql = sp_max_sql & "                         SDC_CANCEL, "
                sp_max_sql = sp_max_sql & "                         SDD_DATE, "
                sp_max_sql = sp_max_sql & "                         OU_CODE, "
                sp_max_sql = sp_max_sql & "                         US_CODE, "
                sp_max_sql = sp_max_sql & "                         SD_SLNO, "
                sp_max_sql = sp_max_sql & "                         IP_NO, "
                sp_max_sql = sp_max_sql & "                         DO_CODE, "
                sp_max_sql = sp_max_sql & "                         EDDATE) "
                sp_max_sql = sp_max_sql & "     VALUES ("
                sp_max_sql = sp_max_sql & "             '" & SqlText(.SDC_NPO) & "', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(.SDC_RESTART) & "', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(sp_sql) & "', "
                sp_max_sql = sp_max_sql & "             'N', "
                sp_max_sql = sp_max_sql & "             sysdate, "
                sp_max_sql = sp_max_sql & "             '" & SqlText(.OU_CODE) & "', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(HttpContext.Current.Session("UserCode")) & "', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(sp_slno) & "', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(.IP_NO) & "', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(.DO_CODE) & "', "
                sp_max_sql = sp_max_sql & "             sysdate) "
            End With
            objOleComm.CommandText = sp_max_sql
            Dim inst As Integer = objOleComm.ExecuteNonQuery()
            ' Commits the single insert; on failure the catch rolls it back and returns False.
            objtrans.Commit()
            Return True
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If objtrans IsNot Nothing Then objtrans.Rollback()
            Return False
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' insert NPO for NPO...........
    ''' </summary>
    ''' <param name="_NPODto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveNpo(ByVal _NPODto As NPODto, Optional ByVal saveBystanderDietNPO As String = "") As Boolean
        ' Records an NPO row in the same way as SaveRestart, then cancels the patient's unbilled
        ' 'P' items and the masters that hold them. With saveBystanderDietNPO "Y", unbilled 'B'
        ' items on those masters are moved to a fresh active copy of their master, so they outlive
        ' the cancellation.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim objtrans As OleDbTransaction
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable
        Dim sp_sql As String = ""
        Dim sp_max_sql As String = ""
        Dim sp_slno As String = ""

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            objtrans = objOleConnection.BeginTransaction
            objOleComm.Transaction = objtrans


            sp_max_sql = " select GEN_SPECIALDIET_SLNO(" & DateTime.Today.Year & ") from dual "
            objOleComm.CommandText = sp_max_sql
            Dim SpSlnoResult As Object = objOleComm.ExecuteScalar()
            sp_slno = IIf(IsDBNull(SpSlnoResult), "", SpSlnoResult)
            sp_sql = GetPrevDiet(_NPODto.IP_NO)
            With _NPODto
                sp_max_sql = " INSERT INTO SPECIALDIET ( "
                sp_max_sql = sp_max_sql & "                         SDC_NPO, "
                sp_max_sql = sp_max_sql & "                         SDC_RESTART, "
                sp_max_sql = sp_max_sql & "                         SDC_PREVDIET, "
                sp_max_sql = sp_max_sql & "                         SDC_CANCEL, "
                sp_max_sql = sp_max_sql & "                         SDD_DATE, "
                sp_max_sql = sp_max_sql & "                         OU_CODE, "
                sp_max_sql = sp_max_sql & "                         US_CODE, "
                sp_max_sql = sp_max_sql & "                         SD_SLNO, "
                sp_max_sql = sp_max_sql & "                         IP_NO, "
                sp_max_sql = sp_max_sql & "                         DO_CODE, "
                sp_max_sql = sp_max_sql & "                         EDDATE) "
                sp_max_sql = sp_max_sql & "     VALUES ("
                sp_max_sql = sp_max_sql & "             '" & SqlText(.SDC_NPO) & "', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(.SDC_RESTART) & "', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(sp_sql) & "', "
                sp_max_sql = sp_max_sql & "             'N', "
                sp_max_sql = sp_max_sql & "             sysdate, "
                sp_max_sql = sp_max_sql & "             '" & SqlText(.OU_CODE) & "', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(HttpContext.Current.Session("UserCode")) & "', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(sp_slno) & "', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(.IP_NO) & "', "
                sp_max_sql = sp_max_sql & "             '" & SqlText(.DO_CODE) & "', "
                sp_max_sql = sp_max_sql & "             sysdate) "
            End With
            objOleComm.CommandText = sp_max_sql
            Dim inst As Integer = objOleComm.ExecuteNonQuery()

            sp_max_sql = " UPDATE DIETBOOKINGDETL "
            ' Every unbilled 'P' item of this IP number is cancelled, on any date, with the
            ' session user recorded.
            sp_max_sql = sp_max_sql & "   SET DBC_CANCEL = 'C', DBD_CANCELDATE = SYSDATE , DBC_CANUSCODE = '" & SqlText(HttpContext.Current.Session("UserCode")) & "' "
            sp_max_sql = sp_max_sql & " WHERE     DIETBOOKINGdetl.DBC_BILLED = 'N' "
            sp_max_sql = sp_max_sql & "       AND DIETBOOKINGdetl.dbc_type = 'P' "
            sp_max_sql = sp_max_sql & "       AND DIETBOOKINGdetl.DB_SLNO in (SELECT DIETBOOKINGMAST.db_slno FROM DIETBOOKINGMAST WHERE   DIETBOOKINGMAST.ip_no = '" & SqlText(_NPODto.IP_NO) & "')  "

            objOleComm.CommandText = sp_max_sql
            Dim inst1 As Integer = objOleComm.ExecuteNonQuery()

            ' Masters holding any unbilled 'P' item are cancelled and lose auto repeat. This also
            ' cancels masters that carry 'B' items, which the block below moves.
            sp_max_sql = " UPDATE DIETBOOKINGMAST "
            sp_max_sql = sp_max_sql & "   SET DBC_CANCEL = 'C', DBD_EDDATE = sysdate "
            sp_max_sql = sp_max_sql & ", DBC_AutoRepeatReqrd='N' "
            sp_max_sql = sp_max_sql & " WHERE db_slno IN "
            sp_max_sql = sp_max_sql & "          (SELECT DIETBOOKINGMAST.db_slno "
            sp_max_sql = sp_max_sql & "             FROM DIETBOOKINGMAST, DIETBOOKINGdetl "
            sp_max_sql = sp_max_sql & "            WHERE     DIETBOOKINGMAST.db_slno = DIETBOOKINGdetl.db_slno "
            sp_max_sql = sp_max_sql & "                  AND DIETBOOKINGMAST.ip_no = '" & SqlText(_NPODto.IP_NO) & "' "
            sp_max_sql = sp_max_sql & "                  AND DIETBOOKINGdetl.DBC_BILLED = 'N' "
            sp_max_sql = sp_max_sql & "                  AND DIETBOOKINGdetl.dbc_type = 'P') "

            objOleComm.CommandText = sp_max_sql
            Dim inst2 As Integer = objOleComm.ExecuteNonQuery()


            If saveBystanderDietNPO <> "" Then
                If saveBystanderDietNPO = "Y" Then

                    ' Finds the masters with unbilled 'B' items. Those that also held unbilled 'P'
                    ' items were cancelled above.
                    sp_max_sql = " Select Distinct DB_SLNO"
                    sp_max_sql = sp_max_sql & " FROM DIETBOOKINGMAST"
                    sp_max_sql = sp_max_sql & "  WHERE db_slno IN"
                    sp_max_sql = sp_max_sql & " (SELECT DIETBOOKINGMAST.db_slno"
                    sp_max_sql = sp_max_sql & "   FROM DIETBOOKINGMAST,"
                    sp_max_sql = sp_max_sql & "     DIETBOOKINGdetl "
                    sp_max_sql = sp_max_sql & "    WHERE DIETBOOKINGMAST.db_slno = DIETBOOKINGdetl.db_slno"
                    sp_max_sql = sp_max_sql & " AND DIETBOOKINGMAST.ip_no      = '" & SqlText(_NPODto.IP_NO) & "'"
                    sp_max_sql = sp_max_sql & " AND DIETBOOKINGdetl.DBC_BILLED = 'N'"
                    sp_max_sql = sp_max_sql & " AND DIETBOOKINGdetl.dbc_type   = 'B'"
                    sp_max_sql = sp_max_sql & " )"

                    objOleComm.CommandText = sp_max_sql
                    Dim dtlistSpDiet As New DataTable
                    Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                        dtlistSpDiet.Load(drMainData)
                    End Using

                    If dtlistSpDiet.Rows.Count > 0 Then

                        For Each dtdata As DataRow In dtlistSpDiet.Rows

                            Dim InPatDietBookingDto As New InPatDietBookingDto
                            ' The replacement serial uses the session hospital code, since the NPO
                            ' DTO carries no hospital of its own.
                            sp_max_sql = "select GEN_CANDIETBOOK_SLNO('" & DateTime.Now.Year & "','" & SqlText(HttpContext.Current.Session("hoCode")) & "') from dual"
                            objOleComm.CommandText = sp_max_sql
                            Dim DietBookSlnoResult As Object = objOleComm.ExecuteScalar()
                            InPatDietBookingDto.DietBookSlNo = IIf(IsDBNull(DietBookSlnoResult), "", DietBookSlnoResult)


                            sp_max_sql = "INSERT INTO DIETBOOKINGMAST "
                            sp_max_sql = sp_max_sql & "(DB_SLNO,PT_NO, DBD_DATE, DBD_TODATE, DBD_CANDDATE, US_CODE,"
                            sp_max_sql = sp_max_sql & "IP_NO, OU_CODE, DBC_CANCEL,"
                            sp_max_sql = sp_max_sql & "DBC_DIETTYPE, DBC_REMARKS,NEEDDISPOSABLECONTAINER,DBC_DIETCHANGE,DMC_MHCODE,DBN_TOTALCALORY, BD_CODE, DBC_NSUSCODE, DBD_NSEDDATE, DBD_EDDATE ) "
                            sp_max_sql = sp_max_sql & "("
                            ' The copy keeps the source header but receives the new serial and
                            ' DBC_CANCEL 'N'.
                            sp_max_sql = sp_max_sql & " Select '" & SqlText(InPatDietBookingDto.DietBookSlNo) & "', PT_NO, DBD_DATE, DBD_TODATE, DBD_CANDDATE, US_CODE,"
                            sp_max_sql = sp_max_sql & "IP_NO, OU_CODE, 'N',"
                            sp_max_sql = sp_max_sql & "DBC_DIETTYPE, DBC_REMARKS,NEEDDISPOSABLECONTAINER,DBC_DIETCHANGE,DMC_MHCODE,DBN_TOTALCALORY, BD_CODE, DBC_NSUSCODE, DBD_NSEDDATE, DBD_EDDATE"
                            sp_max_sql = sp_max_sql & " from DIETBOOKINGMAST"
                            sp_max_sql = sp_max_sql & " WHERE db_slno IN"
                            sp_max_sql = sp_max_sql & "          (SELECT DIETBOOKINGMAST.db_slno "
                            sp_max_sql = sp_max_sql & "             FROM DIETBOOKINGMAST, DIETBOOKINGdetl "
                            sp_max_sql = sp_max_sql & "            WHERE     DIETBOOKINGMAST.db_slno = DIETBOOKINGdetl.db_slno "
                            sp_max_sql = sp_max_sql & "                  AND DIETBOOKINGMAST.ip_no = '" & SqlText(_NPODto.IP_NO) & "' "
                            sp_max_sql = sp_max_sql & "                  AND DIETBOOKINGdetl.DBC_BILLED = 'N' "
                            sp_max_sql = sp_max_sql & "                  AND DIETBOOKINGdetl.dbc_type = 'B')"

                            sp_max_sql = sp_max_sql & "               AND DIETBOOKINGMAST.db_slno='" & SqlText(dtdata("DB_SLNO")) & "') "

                            objOleComm.CommandText = sp_max_sql
                            Dim objOleParam As New OleDbParameter("", OleDbType.LongVarChar)
                            objOleParam.Value = InPatDietBookingDto.DietRemarks
                            objOleComm.Parameters.Clear()
                            objOleComm.Parameters.Add(objOleParam)
                            objOleComm.ExecuteNonQuery()

                            ' The unbilled 'B' items are moved to the new serial, so they now
                            ' belong to the active copy. Billed items and 'P' items stay on the
                            ' old master.
                            sp_max_sql = " UPDATE DIETBOOKINGDETL "
                            sp_max_sql = sp_max_sql & "   SET DB_SLNO= '" & SqlText(InPatDietBookingDto.DietBookSlNo) & "'"
                            sp_max_sql = sp_max_sql & " WHERE     DIETBOOKINGdetl.DBC_BILLED = 'N' "
                            sp_max_sql = sp_max_sql & "       AND DIETBOOKINGdetl.dbc_type = 'B' "
                            sp_max_sql = sp_max_sql & "       AND DIETBOOKINGdetl.DB_SLNO in (SELECT DIETBOOKINGMAST.db_slno FROM DIETBOOKINGMAST WHERE   DIETBOOKINGMAST.ip_no = '" & SqlText(_NPODto.IP_NO) & "' AND DIETBOOKINGMAST.db_slno='" & SqlText(dtdata("DB_SLNO")) & "')  "

                            objOleComm.CommandText = sp_max_sql
                            objOleComm.ExecuteNonQuery()

                        Next

                    End If
                End If
            End If

            objtrans.Commit()
            Return True
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If objtrans IsNot Nothing Then objtrans.Rollback()
            Return False
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function

    Private Function GetPrevDiet(ByVal _ipno As String) As String
        ' Returns the highest dt_code among the live items of the patient's latest live master. It
        ' returns "" when there is none and Nothing after logging a failure. It opens its own
        ' connection.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleConnection As New OleDbConnection
        Dim objOleComm As New OleDbCommand
        Dim sqlQueryString As String = ""
        Dim res As String = ""
        Dim res1 As String = ""
        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            sqlQueryString = " SELECT MAX (dt_code) "
            sqlQueryString = sqlQueryString + "  dtcode "
            sqlQueryString = sqlQueryString + "  FROM dietbookingdetl "
            sqlQueryString = sqlQueryString + " WHERE NVL (dbc_cancel, 'N') = 'N' "
            sqlQueryString = sqlQueryString + "       AND db_slno = "
            sqlQueryString = sqlQueryString + "              (SELECT MAX (db_slno) "
            sqlQueryString = sqlQueryString + "                 FROM dietbookingmast "
            sqlQueryString = sqlQueryString + "                WHERE NVL (dbc_cancel, 'N') = 'N' AND ip_no = '" & SqlText(_ipno) & "') "
            objOleComm.CommandText = sqlQueryString
            ' A NULL MAX, which happens when no live item carries a diet code, becomes an empty
            ' string.
            res = IIf(IsDBNull(objOleComm.ExecuteScalar()), "", objOleComm.ExecuteScalar())
            res1 = res
            Return res1
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Load NPO details..........
    ''' </summary>
    ''' <param name="_ptno"></param>
    ''' <param name="_Ipno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadNpoDetails(ByVal _ptno As String, ByVal _Ipno As String, ByVal IpOp As String) As DataTable

        ' For IpOp "IP", lists the live SPECIALDIET rows of the IP number, oldest first. For any
        ' other value it returns an empty table with no columns.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""

        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection

            If IpOp = "IP" Then
                sqlQueryString = " SELECT SDC_NPO,SDC_RESTART,SDD_DATE, SDC_PREVDIET "
                sqlQueryString = sqlQueryString + "  FROM specialdiet "
                sqlQueryString = sqlQueryString + " WHERE NVL (sdc_cancel, 'N') = 'N'"
                sqlQueryString = sqlQueryString + " AND ip_no = '" & SqlText(_Ipno) & "'"
                sqlQueryString = sqlQueryString + " order by SDD_DATE ASC "
                objOleComm.CommandText = sqlQueryString
                Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                    MainTable.Load(drMainData)
                End Using
            Else
                MainTable.Clear()
            End If
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Load Diet Stop Details..........
    ''' </summary>
    ''' <param name="_ptno"></param>
    ''' <param name="_Ipno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadDietStopDetails(ByVal _ptno As String, ByVal _Ipno As String, ByVal IpOp As String) As DataTable

        ' Lists unbilled items that were stopped (DBC_STOP 'Y' and DBC_CANCEL 'C') with their diet
        ' and supply time, newest master date first. Rows are selected by IP number for "IP" and
        ' by patient number otherwise.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""

        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection


            sqlQueryString = "    SELECT DIETBOOKINGMAST.DBD_DATE,"
            ' DBC_TYPE is shown as text: 'P' and 'B' get labels, and any other value becomes NULL
            ' because this DECODE has no default.
            sqlQueryString = sqlQueryString & " DECODE (DIETBOOKINGDETL.DBC_TYPE, 'P', 'Patient', 'B', 'By Stander ') DBC_TYPE,"
            sqlQueryString = sqlQueryString + "  DietType.DTC_DESC,"
            sqlQueryString = sqlQueryString + "  CanSupplytime.CSC_DESC"
            sqlQueryString = sqlQueryString + " FROM DIETBOOKINGDETL,"
            sqlQueryString = sqlQueryString + "  DIETBOOKINGMAST,"
            sqlQueryString = sqlQueryString + "   DietType,"
            sqlQueryString = sqlQueryString + "  CanSupplytime"
            sqlQueryString = sqlQueryString + " WHERE DIETBOOKINGDETL.DB_SLNO = DIETBOOKINGMAST.DB_SLNO"
            ' Inner joins to DietType and CanSupplytime drop stopped rows that have no diet type
            ' or no supply time.
            sqlQueryString = sqlQueryString + " AND dietbookingdetl.dt_code = DietType.dt_code "
            sqlQueryString = sqlQueryString + " AND dietbookingdetl.cs_code    = CanSupplytime.cs_code"
            sqlQueryString = sqlQueryString + " AND DBC_BILLED='N' "
            sqlQueryString = sqlQueryString + " AND DIETBOOKINGDETL.DBC_STOP ='Y'"
            sqlQueryString = sqlQueryString + " AND DIETBOOKINGDETL.DBC_CANCEL ='C'"
            If IpOp = "IP" Then
                sqlQueryString = sqlQueryString + " AND DIETBOOKINGMAST.IP_NO      = '" & SqlText(_Ipno) & "'"
            Else
                sqlQueryString = sqlQueryString + " AND DIETBOOKINGMAST.PT_NO      = '" & SqlText(_ptno) & "'"
            End If
            sqlQueryString = sqlQueryString + "  order by DIETBOOKINGMAST.DBD_DATE desc "
            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Load DT Doctor Details based on the current admission of the IP number.
    ''' </summary>
    ''' <param name="_Ipno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadDTDoctorDetails(ByVal _Ipno As String) As DataTable

        ' Returns the doctor, speciality, admission date and salutation alias for an IP number,
        ' with the description of the session hospital alongside. Doctors without a salutation
        ' show 'Dr'.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""

        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection


            sqlQueryString = " SELECT nvl(A.doc_qual,'') DocQuaL,nvl(A.DOC_NAME,'') DocName,nvl(B.SPC_DESC,'') DocSpecality,D.IPD_DATE AdmitDate,nvl(E.SAC_ALIAS,'Dr') as SalutAlieas,C.MHC_DESC From"
            sqlQueryString = sqlQueryString + " DOCTOR A, Speciality B,MULTIHOSPITAL C,IPADMISS D,salutation E "
            sqlQueryString = sqlQueryString + " WHERE D.DO_CODE = A.DO_CODE AND "
            sqlQueryString = sqlQueryString + " A.SP_CODE = B.SP_CODE "
            ' Only the salutation is an outer join, so an admission whose doctor or speciality is
            ' missing returns no row.
            sqlQueryString = sqlQueryString + " AND A.SA_CODE=E.SA_CODE(+) "
            sqlQueryString = sqlQueryString + " AND C.MH_CODE= '" & SqlText(HttpContext.Current.Session("HoCode")) & "'"
            sqlQueryString = sqlQueryString + " AND D.ip_no = '" & SqlText(_Ipno) & "'"
            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Load DT Doctor Details based on the Patient number.
    ''' </summary>
    ''' <param name="_ptno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadDietAdmissionDetails(ByVal _ptno As String) As DataTable

        ' Performs the same lookup as LoadDTDoctorDetails but by patient number. It can therefore
        ' return one row per admission, each with its IP_NO.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""

        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection

            sqlQueryString = " SELECT nvl(A.doc_qual,'') DocQuaL,nvl(A.DOC_NAME,'') DocName,nvl(B.SPC_DESC,'') DocSpecality,D.IPD_DATE AdmitDate,nvl(E.SAC_ALIAS,'Dr') as SalutAlieas,C.MHC_DESC,D.IP_NO From"
            sqlQueryString = sqlQueryString + " DOCTOR A, Speciality B,MULTIHOSPITAL C,IPADMISS D,salutation E "
            sqlQueryString = sqlQueryString + " WHERE D.DO_CODE = A.DO_CODE AND "
            sqlQueryString = sqlQueryString + " A.SP_CODE = B.SP_CODE "
            sqlQueryString = sqlQueryString + " AND A.SA_CODE=E.SA_CODE(+) "
            sqlQueryString = sqlQueryString + " AND C.MH_CODE= '" & SqlText(HttpContext.Current.Session("HoCode")) & "'"
            sqlQueryString = sqlQueryString + " AND D.PT_NO = '" & SqlText(_ptno) & "'"
            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable

        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try

    End Function

    Public Function GetDietBillcount(ByVal ptno As String, ByVal dbslno As String) As Integer

        ' Counts the unbilled items of one booking, checked against the patient number. A result
        ' of 0 covers a fully billed booking, an unknown serial and a failure alike.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim resultsnew1 As Integer
        Dim result As String = ""
        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection

            sqlQueryString = "  SELECT count(DBC_BILLED) "
            sqlQueryString = sqlQueryString & " from dietbookingdetl A, dietbookingmast B "
            sqlQueryString = sqlQueryString & " WHERE A.DB_SLNO = B.DB_SLNO AND "
            sqlQueryString = sqlQueryString & " A.DB_SLNO = '" & SqlText(dbslno) & "' "
            sqlQueryString = sqlQueryString & " AND B.pt_no= '" & SqlText(ptno) & "' "
            sqlQueryString = sqlQueryString & " AND A.DBC_BILLED = 'N' "
            objOleComm.CommandText = sqlQueryString
            result = objOleComm.ExecuteScalar
            ' COUNT always returns one row. The number arrives through a String and is converted
            ' back to Integer here.
            resultsnew1 = CType(result, Integer)
            Return resultsnew1
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                                  Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                              & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                               & " , Exception: " & ex.Message _
                                                 & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                                 & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function
#Region "Diet Group"

    ''' <summary>
    ''' DietType Search List
    ''' </summary>
    ''' <param name="StrDietDesc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDietGroupList(Optional ByVal StrDietDesc As String = "") As DataTable

        ' Returns up to 50 active diet groups ordered by description, optionally matching text
        ' anywhere in the description or alias.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            sqlQueryString = "Select * from ( SELECT"
            sqlQueryString += " dg_code,"
            sqlQueryString += " DGC_DESC,"
            sqlQueryString += " DGC_ALIAS "
            sqlQueryString += " FROM DietGroup "
            sqlQueryString += " where nvl(DGC_ACTIVE,'N') ='Y'"
            If (StrDietDesc.Length > 0) Then
                ' Both the columns and the search text are upper-cased, so the match ignores case.
                sqlQueryString += " AND ((upper(DGC_DESC) like '%" + SqlText(StrDietDesc.ToUpper) + "%') or (upper(DGC_ALIAS) like '%" + SqlText(StrDietDesc.ToUpper) + "%'))"
            End If
            sqlQueryString += " order by DGC_DESC)"
            sqlQueryString += " where rownum<=50"
            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                            Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                        & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                         & " , Exception: " & ex.Message _
                                           & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                           & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try

    End Function

    Public Function LoadDietGroupList(ByVal _dietBookDto As InPatDietBookingDto, Optional ByVal DietListType As String = "A", Optional ByVal Billed As String = "A", Optional ByVal CallFrom As String = "") As DataTable
        ' Returns the group-level rows of a booking: items with a DG_CODE but no diet type and no
        ' supply time, together with the group description. The billing and CallFrom filters
        ' behave as in getPatientDayDietList.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            sqlQueryString = " SELECT"
            ' slno and ItemSlno carry the same numbering by DBN_ORDER; the query has no final
            ' ORDER BY of its own.
            sqlQueryString = sqlQueryString + " ROW_NUMBER() OVER(ORDER BY DIETBOOKINGDETL.DBN_ORDER) as slno,"
            sqlQueryString = sqlQueryString + " ROW_NUMBER() OVER(ORDER BY DIETBOOKINGDETL.DBN_ORDER) as ItemSlno,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DB_SLNO DbSerialNo,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DBC_TYPE PersonType,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DG_CODE DgCode,"
            sqlQueryString = sqlQueryString + " dietgroup.DGC_DESC DgDesc,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DBC_CANCEL ItemCancel,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DBN_ORDER DgOrder,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DBD_CANCELDATE DietCancelDate,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DBC_BILLED DietIfBilled,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DB_DATE DietBookedDate,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.CS_CODE SupplyTimeCode,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DDC_MHCODE HocCode,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGDETL.DBC_CHARGEABLE DiatChargable"
            sqlQueryString = sqlQueryString + " FROM DIETBOOKINGDETL,dietgroup"
            sqlQueryString = sqlQueryString + " WHERE"
            If CallFrom = "DIETBOOK" Then
                sqlQueryString = sqlQueryString + "  (NVL (DIETBOOKINGDETL.DBC_CANCEL, 'N') = 'N' OR DIETBOOKINGDETL.DBC_STOP = 'Y')"
            Else
                sqlQueryString = sqlQueryString + " nvl(DIETBOOKINGDETL.DBC_CANCEL,'N')='N'"
            End If
            If (_dietBookDto.DietBookSlNo.Length > 0) Then
                sqlQueryString = sqlQueryString + " AND DIETBOOKINGDETL.DB_SLNO ='" & SqlText(_dietBookDto.DietBookSlNo) & "' "
            End If
            If Billed = "Y" Then
                sqlQueryString = sqlQueryString + " AND nvl(DIETBOOKINGDETL.DBC_BILLED,'N') ='Y' "
            ElseIf Billed = "N" Then
                sqlQueryString = sqlQueryString + " AND nvl(DIETBOOKINGDETL.DBC_BILLED,'N') ='N' "
            End If
            ' The join to dietgroup below also drops NULL group codes. Together with the NULL
            ' tests on DT_CODE and CS_CODE, only pure group rows remain.
            sqlQueryString = sqlQueryString + " AND DIETBOOKINGDETL.DG_CODE is not null  "
            sqlQueryString = sqlQueryString + " AND DIETBOOKINGDETL.DG_CODE = dietgroup.DG_CODE "
            sqlQueryString = sqlQueryString + " AND DIETBOOKINGDETL.DT_CODE  IS  NULL"
            sqlQueryString = sqlQueryString + " AND DIETBOOKINGDETL.CS_CODE  IS  NULL"
            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function
    ''''Reports......GroupList
    Public Function GetDietGroupCombList(Optional ByVal StrDietDesc As String = "", Optional ByVal StrDgCode As String = "", Optional ByVal CsCode As String = "") As DataTable

        ' Returns up to 50 active diet types that appear in active DIETCOMP components of the
        ' given groups, optionally limited to the given supply times.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable

        Try
            ' The group list is escaped and expanded before the connection opens; for example,
            ' G1,G2 becomes the body of 'G1','G2'.
            StrDgCode = SqlText(StrDgCode).Replace(",", "','")
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            sqlQueryString = "Select * from ( SELECT"
            sqlQueryString += " diettype.DT_CODE DietCode,"
            sqlQueryString += " diettype.DTC_DESC DietDesc,"
            sqlQueryString += " diettype.DTC_ALIAS DietAlias,"
            sqlQueryString += " DTN_TOTCALORIE DietCalories"
            sqlQueryString += " FROM diettype,Dietcomp "
            sqlQueryString += " where dtc_status ='Y' and nvl(Dietcomp.DCC_status,'N')='Y' "
            sqlQueryString += " and diettype.dt_code=Dietcomp.dt_code"
            If (StrDietDesc.Length > 0) Then
                sqlQueryString += " AND ((DTC_DESC like '%" + SqlText(StrDietDesc.ToUpper) + "%') or (DTC_ALIAS like '%" + SqlText(StrDietDesc.ToUpper) + "%'))"
            End If

            ' The group filter is always applied. An empty StrDgCode gives IN (''), which matches
            ' nothing, because Oracle treats '' as NULL.
            sqlQueryString = sqlQueryString + " AND DG_CODE in ('" + StrDgCode + "')"
            If (CsCode <> "") Then
                ' CsCode may list several codes, quoted or not; SqlTextList turns them into
                ' separate literals.
                sqlQueryString = sqlQueryString + " AND Dietcomp.CS_CODE in (" + SqlTextList(CsCode) + ")"
            End If

            sqlQueryString += " order by dtC_DESC)"
            sqlQueryString += " where rownum<=50"

            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                            Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                        & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                         & " , Exception: " & ex.Message _
                                           & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                           & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try

    End Function

#End Region


    ''' <summary>
    ''' Get Diet Booked Master Details
    ''' </summary>
    ''' <param name="_InPatDietBookingDto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDietBookMasterDetails(ByVal _InPatDietBookingDto As InPatDietBookingDto) As DataTable
        ' Lists masters, cancelled ones included, dated up to tomorrow's midnight, newest date and
        ' serial first. It filters by IP number and patient number when these are given.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection

            sqlQueryString = " SELECT "
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DB_SLNO DietSlno,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.PT_NO PatNo,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.IP_NO IpNo,"
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DBD_DATE BookedFromDate, DIETBOOKINGMAST.DBC_CANCEL "
            sqlQueryString = sqlQueryString + " FROM DIETBOOKINGMAST"
            sqlQueryString = sqlQueryString + " WHERE "

            ' TRUNC(SYSDATE+1) is midnight tomorrow, so masters dated tomorrow are kept and later
            ' ones are left out.
            sqlQueryString = sqlQueryString + " DIETBOOKINGMAST.DBD_DATE <= TRUNC(SYSDATE+1) "
            If (_InPatDietBookingDto.InPatNo.Length > 0) Then
                sqlQueryString = sqlQueryString + " AND DIETBOOKINGMAST.IP_NO='" & SqlText(_InPatDietBookingDto.InPatNo) & "'"
            End If
            If (_InPatDietBookingDto.PatientNo.Length > 0) Then
                sqlQueryString = sqlQueryString + " AND DIETBOOKINGMAST.PT_NO='" & SqlText(_InPatDietBookingDto.PatientNo) & "'"
            End If
            sqlQueryString = sqlQueryString + " ORDER BY DBD_DATE DESC, DB_SLNO desc "
            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                               Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                           & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                            & " , Exception: " & ex.Message _
                                              & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                              & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get Diet Booking Details based on Patient and Booking dates
    ''' </summary>
    ''' <param name="DbSlno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDietBookDetails(ByVal DbSlno As String) As DataTable

        ' Returns the diet type and food item rows of one booking, with group, food and supply
        ' descriptions, the master's approval, and its date as dd/MM/yyyy text. Rows are sorted by
        ' supply rank, then diet code. Group-only rows are left out.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection
            sqlQueryString = " SELECT "
            sqlQueryString = sqlQueryString + "   DIETGROUP.DGC_DESC,DIETGROUP.DG_CODE,DIETTYPE.DT_CODE,DIETTYPE.DTC_DESC,"
            sqlQueryString = sqlQueryString + "   FOODITEM.FI_CODE,FOODITEM.FIC_DESC,CANSUPPLYTIME.CSC_DESC,NVL(DIETBOOKINGMAST.DBC_APPROVAL,'N') APPROVED,"
            sqlQueryString = sqlQueryString + "   TO_CHAR(DIETBOOKINGMAST.DBD_DATE,'dd/MM/yyyy') DBDDATE,DIETBOOKINGDETL.CS_CODE, DIETBOOKINGDETL.DBC_STOP, DIETBOOKINGDETL.DBC_CANCEL "
            sqlQueryString = sqlQueryString + "   FROM DIETBOOKINGMAST, DIETBOOKINGDETL, DIETTYPE, DIETGROUP, FOODITEM, CANSUPPLYTIME"
            sqlQueryString = sqlQueryString + "        WHERE DIETBOOKINGDETL.DT_CODE=DIETTYPE.DT_CODE(+)"
            sqlQueryString = sqlQueryString + "        AND DIETBOOKINGMAST.DB_SLNO=DIETBOOKINGDETL.DB_SLNO"
            sqlQueryString = sqlQueryString + "        AND DIETBOOKINGDETL.DB_FICODE=FOODITEM.FI_CODE(+)"
            sqlQueryString = sqlQueryString + "        AND DIETBOOKINGDETL.DG_CODE=DIETGROUP.DG_CODE(+)"
            sqlQueryString = sqlQueryString + "        AND DIETBOOKINGDETL.CS_CODE=CANSUPPLYTIME.CS_CODE(+)"
            ' Keeping only rows with a diet type or food item excludes pure group rows, which
            ' LoadDietGroupList returns instead.
            sqlQueryString = sqlQueryString + "        AND (DIETBOOKINGDETL.DT_CODE IS NOT NULL OR DIETBOOKINGDETL.DB_FICODE IS NOT NULL)"
            sqlQueryString = sqlQueryString + "        AND DIETBOOKINGDETL.DB_SLNO='" & SqlText(DbSlno) & "'"
            sqlQueryString = sqlQueryString + "        ORDER BY CANSUPPLYTIME.CSC_RANK,DIETTYPE.DT_CODE"
            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                            Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                        & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                         & " , Exception: " & ex.Message _
                                           & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                           & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try

    End Function

    Public Function getChangeDiet(ByVal _dietBookDto As InPatDietBookingDto) As Boolean
        ' Returns True when the patient has any master, cancelled or not, dated after the current
        ' moment. It returns False when there is none and on failure.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleConnection As New OleDbConnection
        Dim objOleComm As New OleDbCommand
        Dim sqlQueryString As String = ""
        Dim result As Integer = 0
        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection

            sqlQueryString = "SELECT count(*) from dietbookingmast where ip_no='" + SqlText(_dietBookDto.InPatNo) + "'"
            sqlQueryString = sqlQueryString + " AND PT_NO='" + SqlText(_dietBookDto.PatientNo) + "'"
            ' sysdate includes the time of day, so a master dated today at midnight is not counted
            ' once the day has begun.
            sqlQueryString = sqlQueryString + " AND DBD_DATE > sysdate "

            objOleComm.CommandText = sqlQueryString

            result = objOleComm.ExecuteScalar()

            ' Any count above zero means a future booking exists; for example, one master dated
            ' tomorrow gives True.
            If result > 0 Then
                Return True
            Else

                Return False
            End If
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try

    End Function
    Public Function GetDietSlno(ByVal InPatNo As String, ByVal Dietdate As Date) As String
        ' Returns the highest serial among active masters dated Dietdate that are not same-day
        ' masters. It can be limited to one IP number.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim resultss As String
        Dim result As String = ""
        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection

            sqlQueryString = "  select max(DB_SLNO) "
            sqlQueryString = sqlQueryString & " from  dietbookingmast "
            sqlQueryString = sqlQueryString & " WHERE  "
            sqlQueryString = sqlQueryString & " DBD_DATE = to_date('" & Dietdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sqlQueryString = sqlQueryString & " AND DBC_CANCEL = 'N' AND  dbc_ReqToday = 'N' "

            If (InPatNo.Length > 0) Then
                sqlQueryString = sqlQueryString + " AND  IP_NO='" & SqlText(InPatNo) & "'"
            End If
            objOleComm.CommandText = sqlQueryString
            ' With no match, MAX returns NULL and DBNull's ToString gives "", so the caller gets
            ' an empty string rather than Nothing.
            result = objOleComm.ExecuteScalar.ToString
            resultss = result
            Return resultss

        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                             Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                         & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                          & " , Exception: " & ex.Message _
                                            & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                            & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function

    Public Function GetEditUsers(ByVal _dietBookDto As InPatDietBookingDto) As DataTable
        ' Returns the user names behind US_CODE and DBC_NSUSCODE on the patient's latest active
        ' master. The outer joins keep the row, with NULL names, when a code has no matching user.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim resultss As String
        Dim result As String = ""
        Dim MainTable As New DataTable
        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection

            sqlQueryString = "SELECT"
            sqlQueryString = sqlQueryString + " USR1.USC_NAME EditUser, USR2.USC_NAME NSEditUser "
            sqlQueryString = sqlQueryString + " FROM dietbookingmast, users USR1, users USR2 WHERE "
            sqlQueryString = sqlQueryString + " db_slno = (select max(db_slno) from dietbookingmast  where "
            sqlQueryString = sqlQueryString + " ip_no = '" & SqlText(_dietBookDto.InPatNo) & "' and dbc_cancel = 'N') "
            sqlQueryString = sqlQueryString + " and dietbookingmast.US_CODE = USR1.US_CODE(+) "
            sqlQueryString = sqlQueryString + " and dietbookingmast.DBC_NSUSCODE = USR2.US_CODE(+) "
            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                             Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                         & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                          & " , Exception: " & ex.Message _
                                            & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                            & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function

    Public Function GetSupplyRank(ByVal slnos As String) As DataTable
        ' Returns the code, description and rank of the listed supply times, ordered by rank.
        ' slnos is a comma separated list, turned into literals by SqlTextList.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim resultss As String
        Dim result As String = ""
        Dim MainTable As New DataTable
        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection

            sqlQueryString = "SELECT"
            sqlQueryString = sqlQueryString + "  CS_CODE, CSC_DESC, CSC_RANK "
            sqlQueryString = sqlQueryString + " from cansupplytime "
            sqlQueryString = sqlQueryString + " where cs_code in (" & SqlTextList(slnos) & ") order by CSC_RANK Asc "
            objOleComm.CommandText = sqlQueryString
            Using drMainData As OleDb.OleDbDataReader = objOleComm.ExecuteReader()
                MainTable.Load(drMainData)
            End Using
            Return MainTable
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                             Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                         & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                          & " , Exception: " & ex.Message _
                                            & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                            & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function

    Public Function Getdietexist(Optional ByVal dtcode As String = "", Optional ByVal extcode As String = "", Optional ByVal supcode As String = "", Optional ByVal dgcode As String = "", Optional ByVal ipno As String = "") As Boolean
        ' Tells whether the patient already has a live item today for the given diet type and/or
        ' food item, supply time and group.
        Dim objErrorHandlingDAL As New AppSettings
        Dim objOleComm As New OleDbCommand
        Dim objOleConnection As New OleDbConnection
        Dim sqlQueryString As String = ""
        Dim resultsnew1 As Integer
        Dim result As String = ""
        Dim MainTable As New DataTable

        Try
            objOleConnection.ConnectionString = objErrorHandlingDAL.GetConnectionString
            objOleConnection.Open()
            objOleComm.Connection = objOleConnection

            sqlQueryString = "  select count (*) from ( "
            sqlQueryString = sqlQueryString & " select DT_CODE, CS_CODE, DG_CODE from dietbookingmast, DIETBOOKINGDETL where "
            sqlQueryString = sqlQueryString & " dietbookingmast.DB_SLNO = DIETBOOKINGDETL.DB_SLNO AND DIETBOOKINGDETL.DBC_CANCEL = 'N'  "
            If dtcode.Length > 0 Then
                sqlQueryString = sqlQueryString & " AND dt_code = '" & SqlText(dtcode) & "'  "
            End If
            If extcode.Length > 0 Then
                sqlQueryString = sqlQueryString & " AND DB_FICODE = '" & SqlText(extcode) & "'  "
            End If
            ' supcode and dgcode are always compared. Passing "" produces = '', which Oracle never
            ' matches, so the result is False.
            sqlQueryString = sqlQueryString & " AND cs_code =  '" & SqlText(supcode) & "' AND DG_CODE = '" & SqlText(dgcode) & "' "
            ' The range runs from midnight to 23:59:59 of the database server's current day.
            sqlQueryString = sqlQueryString & " AND dietbookingmast.dbd_date between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            If ipno.Length > 0 Then
                sqlQueryString = sqlQueryString + " AND  IP_NO='" & SqlText(ipno) & "'"
            End If
            sqlQueryString = sqlQueryString + ")"


            objOleComm.CommandText = sqlQueryString

            resultsnew1 = CType(objOleComm.ExecuteScalar(), Integer)
            ' The count is taken over the inner select, so several matching rows still give a
            ' single True.
            If resultsnew1 > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            objErrorHandlingDAL.SaveTextToFile("Method : " & _
                                                  Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                              & " : " & Reflection.MethodBase.GetCurrentMethod.Name _
                                               & " , Exception: " & ex.Message _
                                                 & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                                 & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing from a Boolean function yields False, so a failure reads the same
            ' as no existing item.
            Return Nothing
        Finally
            objOleComm.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Doubles single quotes so a value can be placed inside an SQL string literal.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        ' Convert.ToString turns Nothing and DBNull into "", so missing session values become
        ' empty strings. For example, ab'c becomes ab''c, which Oracle reads back as ab'c inside
        ' quotes.
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Turns a comma separated list of codes (quoted or not) into a list of SQL string literals.
    ''' </summary>
    Private Shared Function SqlTextList(ByVal value As String) As String
        Dim items As New List(Of String)
        For Each item As String In Convert.ToString(value).Split(","c)
            ' Each item is trimmed of spaces and then of single quotes at its ends before
            ' escaping. For example, A, 'B' ,C becomes 'A','B','C', and an empty input yields the
            ' single literal ''.
            items.Add("'" & SqlText(item.Trim().Trim("'"c)) & "'")
        Next
        ' The literals are joined with commas and no outer parentheses; callers supply those
        ' around the IN list.
        Return String.Join(",", items.ToArray())
    End Function

End Class
