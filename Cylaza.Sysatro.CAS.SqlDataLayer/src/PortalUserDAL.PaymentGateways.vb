' Data access for portal payment gateway settings, attachment file categories and consultation
' procedures, written as Oracle-style SQL over OleDb. Each method opens its own connection from
' the AppSettings connection string and disposes the command and connection in Finally. On an
' exception it logs through SaveTextToFile and returns a fallback: Nothing for the DataTable
' readers, "" for GetMasterMaxNo and False for the save. SaveEditPaymentGateWay calls
' GetMasterMaxNo to make the serial for a new gateway before it inserts inside its transaction;
' the serial is read on GetMasterMaxNo's own connection, outside that transaction.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PortalUserDAL

    ''' <summary>
    ''' get all the attceched files
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAttachmentFoders(Optional ByVal MhCode As String = "") As DataTable ' DataTable
        Dim dt As New DataTable
        Dim appset As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim dbConnection As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Try
            ' The connection lives only for this call; nothing is pooled or shared with the other
            ' methods at this level.
            dbConnection.ConnectionString = appset.GetConnectionString
            dbConnection.Open()
            cmd.Connection = dbConnection
            Dim sClinicaluser As String = appset.GetClinicalUser
            ' The clinical user value is pasted straight in front of PHYCATEGORYMAST. It must
            ' already end with whatever separator a qualified table name needs, or be empty to use
            ' the unqualified table.
            sSql = " SELECT PORTALPHYFILECATEGORY.PHY_SLNO, " & sClinicaluser & "PHYCATEGORYMAST.PHY_DESC "
            sSql += "  FROM PORTALPHYFILECATEGORY, " & sClinicaluser & "PHYCATEGORYMAST "
            sSql += " WHERE PORTALPHYFILECATEGORY.PHY_SLNO = " & sClinicaluser & "PHYCATEGORYMAST.PHY_SLNO "
            cmd.CommandText = sSql
            Using reader As OleDbDataReader = cmd.ExecuteReader
                ' Load pulls every row into the DataTable before the reader is closed, so the
                ' table stays usable after the connection is disposed.
                dt.Load(reader)
            End Using

            Return dt
        Catch ex As Exception
            ' The exception is swallowed here, so callers see Nothing rather than an exception and
            ' must check for it before using the table.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            'close connection
            cmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds the next serial of the form letter plus (length - 1) digits by reading the highest
    ''' existing value for that letter in tblName.colName and adding one. When a letter's numbers
    ''' are used up, it moves on to the next letter. For example, with length 4 and no rows starting
    ''' with "P", the result is "P001".
    ''' </summary>
    Public Function GetMasterMaxNo(ByVal Key As String, ByVal tblName As String, ByVal colName As String, Optional ByVal length As Integer = 4, Optional ByRef retStat As String = "") As String
        Dim appset As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim dbConnection As New OleDb.OleDbConnection
        Dim i As Integer = 1
        Try
            dbConnection.ConnectionString = appset.GetConnectionString
            dbConnection.Open()
            cmd.Connection = dbConnection
            Dim maxValueAlph As String = "0"
            Dim MaxKey As String = ""
            Dim sSql As String = ""
            Dim MstValue As Long
            Dim skey As String = ""
            Dim lkey As Integer
            ' Only the first character of Key is kept. An empty Key stays empty, and the Asc call
            ' below then throws, so the method logs and returns "".
            Key = Left(Key, 1)
            Dim count As Integer
            Dim result As Boolean

            sSql = ""
            retStat = ""
            ' i becomes the first number that no longer fits in length - 1 digits. For example,
            ' length 4 pads "1" to "1000", so i = 1000.
            i = Val(i.ToString.PadRight(length, "0"))
            ' maxValueAlph is the fallback used when the table has no matching row. With length 4
            ' it is "000".
            maxValueAlph = maxValueAlph.PadLeft(length - 1, "0")

            lkey = Key.Length
            If lkey > 1 Then
                MstValue = Val(Key.Substring(1, length - 1))
                MstValue = MstValue + 1
                Key = Key.Substring(0, 1).ToUpper()
                If (Asc(Key) >= 64 And Asc(Key) <= 90) = False Then Key = "A"
                If MstValue >= i Then
                    If Asc(Key) > 64 And Asc(Key) < 90 Then
                        Key = Chr(Asc(Key) + 1)
                    ElseIf Asc(Key) = 90 Then
                        Key = Chr(Asc(Key) - 25)
                    End If
                    GoTo inc
                Else
                    MaxKey = Key & MstValue.ToString.PadLeft(length - 1, "0")
                    Return MaxKey
                End If
            Else
                ' Only characters from Asc 64 to 90 are accepted as they are. Anything else,
                ' including a lowercase first letter or a digit, falls back to "A".
                If (Asc(Key) >= 64 And Asc(Key) <= 90) = False Then Key = "A"
            End If

inc:
            While True
                ' Takes the greatest colName value whose first character is Key, strips that
                ' letter, converts the rest to a number and adds 1. For example, max "P017" gives
                ' 18. With no match, NVL supplies maxValueAlph, so "000" becomes "00", then 0 + 1
                ' = 1.
                sSql = "Select To_Number(Substr(Nvl(Max(" & colName & "),'" & maxValueAlph & "'),2," & length - 1 & "))+1 From " & tblName & " Where Substr(" & colName & " ,1,1) Like '" & Key & "'"
                cmd.CommandText = sSql
                ' The scalar result is converted implicitly to Long before it is compared with i.
                MstValue = cmd.ExecuteScalar
                If MstValue >= i Then
                    ' When the number has outgrown its digits (for example "P999" + 1 = 1000 with
                    ' length 4), the prefix advances to the next letter and the query runs again
                    ' for that letter.
                    If Asc(Key) > 64 And Asc(Key) < 90 Then
                        Key = Chr(Asc(Key) + 1)
                    ElseIf Asc(Key) = 90 Then
                        ' From "Z", 90 - 25 = 65 wraps the prefix back to "A".
                        Key = Chr(Asc(Key) - 25)
                    Else
                        Exit While
                    End If
                Else
                    Exit While
                End If
            End While

            ' The number is zero-padded back to length - 1 digits. For example, "P" and 18 with
            ' length 4 give "P018".
            MaxKey = Key & MstValue.ToString.PadLeft(length - 1, "0")
            Return MaxKey

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' An empty string is the failure signal; SaveEditPaymentGateWay checks for it before
            ' inserting.
            Return ""
        Finally
            'close connection
            cmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    '<summary>
    'Save payment gateway setting
    '</summary>
    Function SaveEditPaymentGateWay(ByVal PgSettingsDto As PortalPGSettingsDTO) As Object
        ' Returns an Object that can be three things: True after a commit, False after a logged
        ' exception, or the string "Invalid Serial Number" when no serial could be made. Callers
        ' must test for all three.
        Dim sSql As String = ""
        Dim appset As New AppSettings
        Dim cfn As New ClassDbFunctions
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim oTrans As OleDbTransaction
        Dim sSerial As String = ""
        Dim sErrorMgs As String = ""
        Try
            oConnection.ConnectionString = appset.GetConnectionString
            oConnection.Open()
            oCmd.Connection = oConnection
            ' Both the insert and the update run on this transaction, so a failure part way leaves
            ' the table as it was.
            oTrans = oConnection.BeginTransaction
            oCmd.Transaction = oTrans
            Dim pStatus As Integer
            Dim istat As Integer
            With PgSettingsDto
                ' inserting settings to database
                If .Mode = "N" Then
                    ' The serial prefix comes from the first letter of Pg_Name, normalised as
                    ' GetMasterMaxNo does. For example, a name starting with "H" gives "H001" on
                    ' an empty table, and a lowercase or non-letter start gives an "A" serial.
                    .Pg_Slno = GetMasterMaxNo(.Pg_Name, "PAYMENTGATEWAYMAST", "PG_SLNO", 4)
                    If (.Pg_Slno.Trim.Length = 0) Then
                        ' This returns before any statement runs and without a commit.
                        Return "Invalid Serial Number"
                    End If
                    sSql = " INSERT INTO PAYMENTGATEWAYMAST (PG_SLNO, "
                    sSql += "                                MH_CODE, "
                    sSql += "                                PGC_PAYGATEWAYNAME, "
                    sSql += "                                PGC_MERCHANTKEY, "
                    sSql += "                                PGC_HASHKEY, "
                    sSql += "                                PGC_SERVICEPROVIDER, "
                    sSql += "                                PGC_SENTURL, "
                    sSql += "                                PGC_SUCCESSURL, "
                    sSql += "                                PGC_FAILUREURL, "
                    sSql += "                                PGC_ACTIVE) "
                    sSql += "     VALUES (?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?) "

                    oCmd.CommandText = sSql
                    ' OleDb parameters are positional. The AddWithValue calls must follow the
                    ' order of the ? marks in sSql, and appending "" turns a Nothing property into
                    ' an empty string.
                    oCmd.Parameters.AddWithValue("?", .Pg_Slno & "")
                    oCmd.Parameters.AddWithValue("?", .MultiHospitalCode & "")
                    oCmd.Parameters.AddWithValue("?", .Pg_Name & "")
                    oCmd.Parameters.AddWithValue("?", .Pg_MerchantId & "")
                    oCmd.Parameters.AddWithValue("?", .Pg_SaltKey & "")
                    oCmd.Parameters.AddWithValue("?", .Pg_ServiceProvider & "")
                    oCmd.Parameters.AddWithValue("?", .Pg_BaseUrl & "")
                    oCmd.Parameters.AddWithValue("?", .Pg_SuccessUrl & "")
                    oCmd.Parameters.AddWithValue("?", .Pg_FailureUrl & "")
                    oCmd.Parameters.AddWithValue("?", .Pg_Active & "")
                    pStatus = oCmd.ExecuteNonQuery

                ElseIf .Mode = "E" Then
                    sSql = " UPDATE PAYMENTGATEWAYMAST "
                    sSql += "   SET PGC_PAYGATEWAYNAME = ?, "
                    sSql += "       PGC_MERCHANTKEY = ?, "
                    sSql += "       PGC_HASHKEY = ?, "
                    sSql += "       PGC_SERVICEPROVIDER = ?, "
                    sSql += "       PGC_SENTURL = ?, "
                    sSql += "       PGC_SUCCESSURL = ?, "
                    sSql += "       PGC_FAILUREURL = ?, "
                    sSql += "       PGC_ACTIVE = ? "
                    sSql += " WHERE PG_SLNO = ? AND MH_CODE = ? "
                    oCmd.CommandText = sSql
                    oCmd.Parameters.AddWithValue("?", .Pg_Name & "")
                    oCmd.Parameters.AddWithValue("?", .Pg_MerchantId & "")
                    oCmd.Parameters.AddWithValue("?", .Pg_SaltKey & "")
                    oCmd.Parameters.AddWithValue("?", .Pg_ServiceProvider & "")
                    oCmd.Parameters.AddWithValue("?", .Pg_BaseUrl & "")
                    oCmd.Parameters.AddWithValue("?", .Pg_SuccessUrl & "")
                    oCmd.Parameters.AddWithValue("?", .Pg_FailureUrl & "")
                    oCmd.Parameters.AddWithValue("?", .Pg_Active & "")
                    ' The key values come last because the WHERE clause's ? marks follow the eight
                    ' SET columns.
                    oCmd.Parameters.AddWithValue("?", .Pg_Slno & "")
                    oCmd.Parameters.AddWithValue("?", .MultiHospitalCode & "")
                    ' The affected-row count is not checked. An update whose PG_SLNO and MH_CODE
                    ' match no row still commits and returns True.
                    istat = oCmd.ExecuteNonQuery
                End If
            End With
            ' A Mode other than "N" or "E" runs no statement, yet it still commits and returns
            ' True.
            oTrans.Commit()
            oConnection.Close()
            Return True
        Catch ex As Exception
            ' oTrans is still Nothing if opening the connection failed, which is why it is tested
            ' before the rollback.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            'close connection
            oCmd.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' empty serialno for all description
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSavedGateways(ByVal MhCode As String, Optional ByVal SerialNo As String = "", Optional ByVal GatewayType As String = "P") As DataTable ' DataTable
        Dim dt As New DataTable
        Dim appset As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim dbConnection As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Try
            dbConnection.ConnectionString = appset.GetConnectionString
            dbConnection.Open()
            cmd.Connection = dbConnection
            sSql = " SELECT PAYMENTGATEWAYMAST.PG_SLNO, "
            sSql += "       PAYMENTGATEWAYMAST.MH_CODE, "
            sSql += "       PGC_PAYGATEWAYNAME, "
            sSql += "       PGC_MERCHANTKEY, "
            sSql += "       PGC_HASHKEY, "
            sSql += "       PGC_SERVICEPROVIDER, "
            sSql += "       PGC_SENTURL, "
            sSql += "       PGC_SUCCESSURL, "
            sSql += "       PGC_FAILUREURL,PGC_ACCESSCODE,PGC_ENCKEY, "
            sSql += "       (SELECT MHC_DESC "
            sSql += "          FROM MULTIHOSPITAL "
            sSql += "         WHERE PAYMENTGATEWAYMAST.MH_CODE = MULTIHOSPITAL.MH_CODE) "
            sSql += "          CLINICNAME, "
            sSql += "       CASE "
            ' DEFAULTVAL is "Y" on every row only when exactly one active gateway exists for
            ' MhCode; with zero or several it is "N".
            sSql += "          WHEN (SELECT COUNT (*) "
            sSql += "                  FROM PAYMENTGATEWAYMAST "
            sSql += "                 WHERE MH_CODE = ? AND NVL (PGC_ACTIVE, 'Y') = 'Y') = 1 "
            ' Each parameter is added right after its ? is appended, so the parameter order tracks
            ' the text as it is built.
            cmd.Parameters.AddWithValue("?", MhCode & "")
            sSql += "          THEN "
            sSql += "             'Y' "
            sSql += "          ELSE "
            sSql += "             'N' "
            sSql += "       END "
            sSql += "          DEFAULTVAL, "
            ' NVL defaults make NULL columns read as active "Y", pay type "Q" and gateway type
            ' "P", in both the filters and the returned columns.
            sSql += "       NVL (PGC_ACTIVE, 'Y') PGC_ACTIVE,PAYMENTGATEWAYMAST.BP_CODE,BANKPAYMENTTYPES.BPC_TRANSTYPE,PAYMENTGATEWAYDETL.BKC_CODE,PGC_DESCRIPTION, "
            sSql += " PAYMENTGATEWAYMAST.SW_CODE,SWIPEMACHINES.BKC_CODE SWIPEBKCCODE,nvl(PAYMENTGATEWAYMAST.PGC_PAYTYPE,'Q') PGC_PAYTYPE,nvl(PAYMENTGATEWAYMAST.PGC_TYPE,'P') PGC_TYPE,PGC_ORDERSTATUSURL "
            sSql += "  FROM PAYMENTGATEWAYMAST,PAYMENTGATEWAYDETL,BANKPAYMENTTYPES ,SWIPEMACHINES "
            sSql += " WHERE NVL (PGC_ACTIVE, 'Y') = 'Y' "
            ' The (+) outer joins keep gateways that have no detail, bank type or swipe machine
            ' row. Only the detail row is tied to MhCode; master rows are not filtered by hospital
            ' here.
            sSql += " and PAYMENTGATEWAYMAST.PG_SLNO=PAYMENTGATEWAYDETL.PG_SLNO(+) and PAYMENTGATEWAYDETL.MH_CODE (+)= ? "
            cmd.Parameters.AddWithValue("?", MhCode & "")
            sSql += " and PAYMENTGATEWAYMAST.BP_CODE=BANKPAYMENTTYPES.BP_CODE(+) "
            sSql += " and PAYMENTGATEWAYMAST.SW_CODE=SWIPEMACHINES.SW_CODE(+)"
            ' SerialNo takes precedence, so when it is given, GatewayType is ignored.
            If SerialNo <> "" Then
                sSql += " and PAYMENTGATEWAYMAST.PG_SLNO=?"
                cmd.Parameters.AddWithValue("?", SerialNo)
            ElseIf GatewayType <> "" Then
                sSql += " and nvl(PAYMENTGATEWAYMAST.PGC_TYPE,'P')=?"
                cmd.Parameters.AddWithValue("?", GatewayType)
            End If
            cmd.CommandText = sSql
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using

            Return dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returns Nothing after logging; an empty DataTable instead means the query ran but
            ' found no active gateways.
            Return Nothing
        Finally
            'close connection
            cmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' get all the prodcedures for consultation procedures
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetProceduresForConsultation(ByVal MhCode As String) As DataTable ' DataTable
        Dim dt As New DataTable
        Dim appset As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim dbConnection As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Try
            dbConnection.ConnectionString = appset.GetConnectionString
            dbConnection.Open()
            cmd.Connection = dbConnection
            sSql = " SELECT PD_CODE, "
            sSql += "         PDC_DESC, "
            sSql += "         PDC_ALIAS, "
            sSql += "         PDN_RATE "
            sSql += "    FROM VW_PRODESCRIPTION "
            sSql += "   WHERE (PDC_STATUS = 'Y') "
            ' The = comparison needs the subquery to yield at most one OPC_OUCODE. No row gives an
            ' empty table. More than one row makes Oracle raise an error, which is logged, and the
            ' method returns Nothing.
            sSql += "         AND OU_CODE = (SELECT OPC_OUCODE "
            sSql += "                          FROM VW_OPPARAM "
            sSql += "                         WHERE MH_CODE = ?) "
            cmd.Parameters.AddWithValue("?", MhCode & "")
            sSql += "ORDER BY PDC_DESC "
            cmd.CommandText = sSql
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using

            Return dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            'close connection
            cmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

End Class
