' Pharmacy data-access routines: an insurance lookup by patient, patient-number normalisation
' driven by outpatient parameters, lists of active common-medicine packages and their items, batch
' stock rows for an item, and bill collection status for sale and refund bills. Each method builds
' its own OleDbConnection from the AppSettings connection string, runs one or two queries with
' positional "?" parameters, and disposes the command and connection in its Finally block. No
' state is shared between methods, so they can be called in any order. On any exception the method
' logs through AppSettings.SaveTextToFile with the current request URL and returns Nothing, so
' callers must test the result before use.
Imports System
Imports System.Text
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection


Partial Public Class PharmacyDAL

    ''' <summary>
    ''' Returns the insurance rows of one patient, joined to their insurance company, policy, TPA
    ''' and scheme names; the SQL is built only when policy is empty.
    ''' </summary>
    Public Function LoadInsuranceDetails(ByVal PatientNo As String, Optional ByVal VscSlNo As String = "", Optional ByVal policy As String = "") As DataTable

        ' AppSettings supplies both the connection string and the error logger used in the Catch
        ' block.
        Dim logClass As New AppSettings
        Dim cmd As OleDbCommand
        Dim conn As New OleDbConnection
        Dim dt As DataTable

        cmd = New OleDbCommand
        dt = New DataTable()
        Dim strSql As [String] = ""
        Try
            conn.ConnectionString = logClass.GetConnectionString()
            conn.Open()
            If policy = "" Then
                ' DECODE over NVL yields 'Y' when TP_CODE holds a value and 'N' when it is null,
                ' so TPAREQ tells the caller whether a TPA applies; a TP_CODE stored as the
                ' literal 'N' also yields 'N'.
                strSql = "SELECT DECODE (NVL (A.TP_CODE, 'N'), 'N', 'N', 'Y') TPAREQ, "
                strSql &= "       A.TP_CODE, "
                strSql &= "       A.TPA_ID, "
                strSql &= "       A.IN_CODE, "
                strSql &= "       A.INS_POLICYNO, "
                strSql &= "       A.PO_CODE, "
                strSql &= "       A.OR_CODE, "
                strSql &= "       A.IND_PFDATE, "
                strSql &= "       A.IND_PTO, "
                strSql &= "       A.OP_DEDUCTAMT, "
                strSql &= "       A.OP_COPAYMENTPER, "
                strSql &= "       A.OP_COPAYMENT, "
                strSql &= "       A.IND_MAXLIMIT, "
                strSql &= "       A.US_CODE, "
                strSql &= "       A.INS_SLNO, "
                strSql &= "       A.PT_NO, "
                strSql &= "       A.INC_MEMBERID,"
                strSql &= "       A.POC_TYPE, "
                ' The empty literal keeps an SC_CODE column in the result, while the policy's real
                ' scheme code is returned separately as SCHEMECODE.
                strSql &= "       '' SC_CODE, "
                strSql &= "       A.VISIT_REASON, "
                strSql &= "       A.PH_COPAYMENTPER, "
                strSql &= "       A.EDDATE, "
                strSql &= "       A.IP_COPAYMENTPER, "
                strSql &= "       A.PHIP_COPAYMENTPER, "
                strSql &= "       A.IND_IPMAXLIMIT, "
                strSql &= "       A.OP_CONCOPAYMENTPER, "
                strSql &= "       A.OP_COPAYFORALL, "
                strSql &= "       NVL (A.OP_COPERBASEDON, 'N') OP_COPERBASEDON, "
                strSql &= "       NVL (A.IP_COPERBASEDON, 'N') IP_COPERBASEDON, "
                strSql &= "       A.OP_MAXCEILING, "
                strSql &= "       A.INS_CARDFILENAME, "
                strSql &= "       A.OPN_DEDUCTPER, "
                strSql &= "       A.OPN_PRODEDUCTPER, "
                strSql &= "       A.OPN_PHDEDUCTPER, "
                strSql &= "       A.OPN_PRODEDUCTAMT, "
                strSql &= "       A.OPN_PHDEDUCTAMT, "
                strSql &= "       NVL (A.INC_SCHEMEBASEDON, 'P') INC_SCHEMEBASEDON, "
                strSql &= "       B.INC_DESC INSCOMPANY, "
                strSql &= "     C.POC_NAME POLICYNAME, "
                strSql &= "     A.TP_CODE TPCODE,D.TPA_NAME TPANAME, "
                strSql &= "     C.SC_CODE SCHEMECODE,E.SCC_DESC SCHEMENAME "
                ' Oracle comma-join; the (+) markers below make every master table optional, so a
                ' patient's insurance row is still returned when a company, policy, TPA or scheme
                ' row is missing, with the looked-up names coming back null.
                strSql &= "  FROM PATINSURANCE A,INSURANCEMASTER B,POLICYMASTER C,TPAMASTER D,SCHEMEMAST E  "
                strSql &= " WHERE PT_NO = ? "
                ' The parameter is added while the text is still being built; this works because
                ' OleDb binds "?" markers by position, and this query has only one. A Nothing
                ' patient number is bound as an empty string.
                cmd.Parameters.AddWithValue("?", If(PatientNo, ""))
                ' The policy join uses both IN_CODE and PO_CODE, because a policy is matched
                ' within its insurance company, and the scheme name is reached through the
                ' policy's SC_CODE.
                strSql &= "    AND A.IN_CODE=B.IN_CODE(+) AND A.IN_CODE=C.IN_CODE(+) AND A.PO_CODE=C.PO_CODE(+)  "
                strSql &= "    AND A.TP_CODE=D.TP_CODE(+) AND C.SC_CODE =E.SC_CODE(+)  "

            End If
            cmd.Connection = conn
            cmd.CommandText = strSql
            ' DataTable.Load reads every row and takes its column names from the select aliases,
            ' such as INSCOMPANY, POLICYNAME and SCHEMENAME.
            Using rowsAffected As OleDbDataReader = cmd.ExecuteReader
                dt.Load(rowsAffected)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            ' Any failure, including one from opening the connection, is logged with the class
            ' name, method name and raw request URL, and Nothing is returned in place of a table.
            logClass.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposing here also closes the connection on the error path, where the explicit
            ' Close above is skipped.
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Turns a patient number as typed into the stored format, using the prefix character, starting
    ''' characters and generation mode read for the hospital code in the session, plus the
    ''' hospital-group flag.
    ''' </summary>
    Public Function PatientNumberConvert(ByVal PatientNo As String) As String
        Dim _logClass As New AppSettings
        Dim _Cmd As OleDbCommand
        Dim _Conn As New OleDbConnection
        Dim dt As DataTable
        Dim p As Integer
        Dim _Iden As String
        Dim _Strtini As String
        Dim str As String = ""
        Dim _Genmod As String
        Dim _Prefix As String
        Dim _Patnumber As String
        Dim hospitalgroup As String

        ' _Genmod starts empty so that it holds a defined value before the parameter row is read.
        _Genmod = ""

        _Cmd = New OleDbCommand
        dt = New DataTable()

        Try
            _Conn.ConnectionString = _logClass.GetConnectionString
            _Conn.Open()
            _Cmd.Connection = _Conn

            ' NVL defaults give opc_char 'N' (no prefix rule) and the generation mode 'D';
            ' opc_First is read without a default.
            str = "select nvl(opc_char,'N') opc_char,opc_First,OPC_PTNOSTARTCHAR,nvl(OPC_PATNOGENMODE,'D') OPC_PATNOGENMODE from VW_OPPARAM where MH_CODE=?"
            ' The hospital code comes from the web session, so this method needs a live
            ' HttpContext; a missing session value is bound as an empty string.
            _Cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            _Cmd.CommandText = str
            Using _RdrReader = _Cmd.ExecuteReader()

                ' The result of Read is not tested, so when there is no parameter row the
                ' GetString call throws, and the method logs the error and returns Nothing.
                _RdrReader.Read()
                _Iden = _RdrReader.GetString(0).ToUpper()
                ' Any opc_char value other than "N" loads the prefix and the optional starting
                ' characters; with "N" both stay empty.
                If _Iden.Trim() <> "N" Then
                    _Prefix = _RdrReader.GetString(1).ToUpper()
                    If _RdrReader.IsDBNull(2) Then
                        _Strtini = ""
                    Else : _Strtini = _RdrReader.GetString(2).ToUpper()
                    End If

                Else
                    _Prefix = ""
                    _Strtini = ""
                End If
                ' The generation mode is read in either case, because mode "A" changes how the
                ' number is split and padded below.
                _Genmod = _RdrReader.GetString(3).ToUpper()

            End Using

            _Cmd.Parameters.Clear()
            ' Reuses the same command; clearing parameters first is needed because this query has
            ' no "?" marker and the old value would still be bound.
            str = "select NVL(hospitalGroup,'N') hospitalGroup from hospital"
            _Cmd.CommandText = str
            Using _RdrReader = _Cmd.ExecuteReader()
                _RdrReader.Read()
                hospitalgroup = _RdrReader.GetString(0).ToUpper()
            End Using

            ' Upper-casing here makes the A-to-Z test below and every prefix comparison
            ' independent of how the user typed the number.
            PatientNo = PatientNo.ToUpper
            _Patnumber = _Prefix
            ' In mode "A" a leading letter becomes the prefix and is stripped, so "B123" gives
            ' prefix "B" and number "123"; a number starting with a digit gets prefix "A". An
            ' empty number makes Asc throw, which ends in Nothing.
            If _Genmod = "A" Then
                If Asc(Left(PatientNo, 1)) >= Asc("A") And Asc(Left(PatientNo, 1)) <= Asc("Z") Then
                    _Patnumber = Left(PatientNo, 1)
                    PatientNo = Mid(PatientNo, 2)

                Else
                    _Patnumber = "A"

                End If
            End If
            ' Only "Y" runs the prefix-aware formats; "N" and any other value fall through to
            ' plain zero padding.
            If _Iden = "Y" Then
                If IsDBNull(_Patnumber) Then
                    p = InStr(PatientNo, "-")
                    ' Keeps everything up to and including the dash, then pads the part after it
                    ' to nine digits and keeps its last 10-p characters, so the result is 10
                    ' characters long.
                    PatientNo = Left(PatientNo, p) & Right(Format(CLng(Right(PatientNo, Len(PatientNo) - p)), "000000000"), 10 - p)
                Else
                    If Len(_Patnumber) = 2 Then
                        If IsNumeric(Left(PatientNo, 2)) Then
                            p = InStr(PatientNo, "-")
                            If p > 0 Then
                                ' Example: "12-345" gives p = 3; "345" is formatted as
                                ' "000000345", and its last 7 characters give "12-0000345".
                                PatientNo = Left(PatientNo, p) & Right(Format(CLng(Right(PatientNo, Len(PatientNo) - p)), "000000000"), 10 - p)
                            Else
                                ' For a hospital group, a non-empty OPC_PTNOSTARTCHAR takes the
                                ' place of the prefix; prefix "AB" and input "123" otherwise give
                                ' "AB00000123".
                                If hospitalgroup = "Y" Then
                                    If IsDBNull(_Strtini) Or Len(Trim(_Strtini)) = 0 Then
                                        PatientNo = _Patnumber & Format(CLng(PatientNo), "00000000")
                                    Else
                                        PatientNo = _Strtini & Format(CLng(PatientNo), "00000000")
                                    End If
                                Else
                                    PatientNo = _Patnumber & Format(CLng(PatientNo), "00000000")
                                End If

                            End If
                        Else
                            ' When the number starts with non-digits, its own first two characters
                            ' become the prefix: "XY45" becomes "XY00000045". A remainder that is
                            ' not numeric makes CLng throw, so the method returns Nothing.
                            _Patnumber = Left(PatientNo, 2)
                            PatientNo = _Patnumber & Format(CLng(Mid(PatientNo, 3, Len(PatientNo))), "00000000")
                        End If
                    Else
                        ' With prefix "H", the input "77" becomes "H000000077"; an input such as
                        ' "K12" keeps its own letter and becomes "K000000012".
                        If IsNumeric(Left(PatientNo, 1)) Then
                            PatientNo = _Patnumber & Format(CLng(PatientNo), "000000000")
                        Else
                            _Patnumber = Left(PatientNo, 1)
                            PatientNo = _Patnumber & Format(CLng(Mid(PatientNo, 2, Len(PatientNo))), "000000000")
                        End If
                    End If
                End If
            Else
                ' Numbers already ten or more characters long are returned as they stand after
                ' upper-casing and any mode "A" letter stripping.
                If Len(PatientNo) < 10 Then
                    If _Genmod = "A" Then
                        ' Val reads leading digits only, so "12X" pads as 12; prefix "B" and "123"
                        ' give "B000000123".
                        PatientNo = _Patnumber & Val(PatientNo).ToString().PadLeft(9, "0"c)
                    Else
                        ' Without mode "A" there is no letter, and "123" becomes "0000000123".
                        PatientNo = Val(PatientNo).ToString().PadLeft(10, "0"c)
                    End If

                Else
                End If
            End If

            Return PatientNo
        Catch ex As Exception
            _logClass.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Cmd.Dispose()
            _Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the items of one active common-medicine package, one row per detail line with its
    ''' item code and quantity, sorted by package description.
    ''' </summary>
    Public Function GetPackageMedicineDetails(Optional ByVal cocode As String = "") As DataTable

        Dim _Cmd As New OleDbCommand
        Dim _Conn As New OleDbConnection
        Dim _logClass As New AppSettings

        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            _Conn.ConnectionString = _logClass.GetConnectionString()
            _Conn.Open()
            _Cmd.Connection = _Conn

            sSql = "  SELECT COMMONMEDICINEMAST.CO_CODE,COMMONMEDICINEDETL.it_code  ,COMMONMEDICINEDETL.CON_QTY, "
            sSql &= " COMMONMEDICINEMAST.COC_DESC Item, "
            sSql &= " COMMONMEDICINEMAST.COC_ALIAS "
            sSql &= "FROM COMMONMEDICINEMAST,COMMONMEDICINEDETL "
            ' The inner join means a package with no detail rows returns nothing, and only
            ' packages whose COC_STATUS is 'Y' are listed.
            sSql &= " WHERE  COMMONMEDICINEMAST.co_code=COMMONMEDICINEDETL.co_code AND COMMONMEDICINEMAST.COC_STATUS = 'Y'  "
            sSql &= " And COMMONMEDICINEMAST.CO_CODE =?  "
            ' A Nothing package code is bound as an empty string.
            _Cmd.Parameters.AddWithValue("?", If(cocode, ""))

            sSql &= " ORDER BY COMMONMEDICINEMAST.COC_DESC ASC "

            _Cmd.CommandText = sSql
            Using _Rdr As OleDbDataReader = _Cmd.ExecuteReader
                dt.Load(_Rdr)
            End Using
            _Conn.Close()
            Return dt
        Catch ex As Exception
            _logClass.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Cmd.Dispose()
            _Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active common-medicine packages with code, description (as Item) and alias, ordered by
    ''' description.
    ''' </summary>
    Public Function GetPackageMedicine(Optional ByVal sFilterConditions As String = "") As DataTable

        Dim _Cmd As New OleDbCommand
        Dim _Conn As New OleDbConnection
        Dim _logClass As New AppSettings

        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            _Conn.ConnectionString = _logClass.GetConnectionString()
            _Conn.Open()
            _Cmd.Connection = _Conn

            sSql = "  SELECT COMMONMEDICINEMAST.CO_CODE, "
            sSql &= " COMMONMEDICINEMAST.COC_DESC Item, "
            sSql &= " COMMONMEDICINEMAST.COC_ALIAS "
            sSql &= "FROM COMMONMEDICINEMAST "
            sSql &= " WHERE  COMMONMEDICINEMAST.COC_STATUS = 'Y'  "
            ' The filter is appended verbatim after "And", so it must be a complete SQL condition
            ' on COMMONMEDICINEMAST columns; an empty filter lists every active package, and
            ' Nothing makes .Length throw, which ends in Nothing.
            If sFilterConditions.Length > 0 Then
                sSql &= " And " & sFilterConditions
            End If
            sSql &= " ORDER BY COMMONMEDICINEMAST.COC_DESC ASC "

            _Cmd.CommandText = sSql
            Using _Rdr As OleDbDataReader = _Cmd.ExecuteReader
                dt.Load(_Rdr)
            End Using
            _Conn.Close()
            Return dt
        Catch ex As Exception
            _logClass.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Cmd.Dispose()
            _Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the stock batches of one item, optionally limited to an outlet and a hospital code,
    ''' as rows shaped for a sale grid with tax, MRP, pack, unit and item-category settings.
    ''' </summary>
    Public Function PB_BatchDetailsForPackage(ByVal itemcode As String, ByVal oucode As String, ByVal itemdate As Date, Optional ByVal mhcode As String = "", Optional ByVal qty As Decimal = 0, Optional ByVal callfrom As String = "") As DataTable
        Dim logClass As New AppSettings
        Dim cmd As OleDbCommand
        Dim conn As New OleDbConnection
        Dim dt As DataTable
        cmd = New OleDbCommand
        dt = New DataTable()
        Dim strSql As [String] = ""
        Try
            conn.ConnectionString = logClass.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            ' The quoted literals are fixed starting values (serial 1, zero discounts, not
            ' insured, not saved or edited) repeated on every row, so the grid receives these
            ' columns without further work.
            strSql = "  SELECT '1' Slno, '0' Disc,'0.00' DiscAmt,'0'Co,'0.00' CoPayAmt,'false' Insured,'false' PK,'0'Saved, '0' Removed,'0' Edited,'2' ItemSlno,''Value,"
            strSql &= "meddesc.itc_desc Item,NVL(PHAMEDSTOCK.ITN_STRIP,1) strip,TO_CHAR( PHAMEDSTOCK.ITD_DOCDT,'dd/mm/yyyy') docdt, PHAMEDSTOCK.SU_CODE Sucode, "
            strSql &= "  PHAMEDSTOCK.ITC_BATCHNO Batch, TO_CHAR(PHAMEDSTOCK.ITD_EXPDATE,'dd/mm/yyyy')  Expiry, PHAMEDSTOCK.ITC_MRPTYPE mrptype,PHAMEDSTOCK.ITN_MRP MRP,  "
            strSql &= "         NVL(PHAMEDSTOCK.ITN_PACK,1) Pack,  PHAMEDSTOCK.TX_CODE txcode,   TAX.TXN_SALPER Salesperc, PHAMEDSTOCK.ITC_DOCNO docno, "
            strSql &= "          PHAMEDSTOCK.ITC_DOCTYPE doctype, PHAMEDSTOCK.ITC_SLNO itcslno, PHAMEDSTOCK.ITN_PRATE Rate, PHAMEDSTOCK.ITC_PURTYPE purtype,"
            strSql &= "         PHAMEDSTOCK.IT_CODE ItemCode,  PHAMEDSTOCK.OU_CODE,  PHAMEDSTOCK.ITN_LOOSE, PHAMEDSTOCK.ITN_QTY  , PHAMEDSTOCK.ITC_BATCHNO  ProMastSlNo,"
            ' quanty merges whole and loose stock: with no loose count it is ITN_QTY; with a whole
            ' ITN_QTY it is the text qty.loose, so 5 and 3 give "5.3"; with a fractional ITN_QTY
            ' the loose digits are added as a fraction, so 5.5 and 3 give 5.8.
            strSql &= "            decode(nvl(PHAMEDSTOCK.ITN_LOOSE,0),0,PHAMEDSTOCK.ITN_QTY,decode(nvl(PHAMEDSTOCK.ITN_QTY,0)- trunc(nvl(PHAMEDSTOCK.ITN_QTY,0)),0, "
            strSql &= "            nvl(PHAMEDSTOCK.ITN_QTY,0)||'.'||PHAMEDSTOCK.ITN_LOOSE, "
            strSql &= "            to_number(nvl(PHAMEDSTOCK.ITN_QTY,0))+ to_number(0||'.'||PHAMEDSTOCK.ITN_LOOSE))) quanty, "
            strSql &= "          PHAMEDSTOCK.ITN_ORIGINALMRP Originalmrp, PHAMEDSTOCK.pdn_barcode BarCode,UOM.UNC_ALIAS UOM,'0' Qty,'0' Loose, "
            strSql &= "   MEDDESC.ITC_BREAKABLE Breakable,MEDDESC.ITN_BREAKQTY BreakQty,MEDCATEGORY.MCC_STOCKABLE Stockable,MEDCATEGORY.MCC_BATCHRQD BatchReqrd,"
            strSql &= "  NVL(MEDDESC.ITC_DEFSALETYPE,'N')ITC_DEFSALETYPE,nvl(MEDDESC.ITN_PACK,'0')ITN_PACK,nvl(MEDDESC.ITN_STRIP,'0')ITN_STRIP  "
            strSql &= "    FROM PHAMEDSTOCK,meddesc,UOM,TAX,medcategory   "
            strSql &= "   WHERE ( PHAMEDSTOCK.TX_CODE = TAX.TX_CODE(+) ) and   phamedstock.it_code=MEDDESC.IT_CODE  and UOM.UN_CODE =MEDDESC.UN_CODE and "
            ' Tax is outer-joined, so batches without a tax code still appear with a null
            ' Salesperc; item, unit and category are inner joins and must exist.
            strSql &= "            MEDCATEGORY.MC_CODE =MEDDESC.MC_CODE  and    phamedstock.it_code = ?  "
            cmd.Parameters.AddWithValue("?", If(itemcode, ""))
            ' Optional filters are added only when given, and each parameter is added right after
            ' its marker, keeping the positional order item, outlet, hospital that OleDb requires.
            If oucode <> "" Then
                strSql &= "          and  phamedstock.ou_code = ?  "
                cmd.Parameters.AddWithValue("?", oucode)
            End If
            If mhcode <> "" Then
                strSql &= "  and phc_mhcode=?  "
                cmd.Parameters.AddWithValue("?", mhcode)
            End If
            ' The CommonTemplate caller gets the largest stock first; all other callers get the
            ' earliest expiry first. Both break ties by batch number.
            If callfrom = "CommonTemplate" Then
                strSql &= "ORDER BY quanty desc,PHAMEDSTOCK.ITD_EXPDATE ASC,    "
                strSql &= "         PHAMEDSTOCK.ITC_BATCHNO ASC  "
            Else
                strSql &= "ORDER BY PHAMEDSTOCK.ITD_EXPDATE ASC,    "
                strSql &= "         PHAMEDSTOCK.ITC_BATCHNO ASC  "
            End If
            cmd.CommandText = strSql
            ' The connection is not closed explicitly here; the Dispose call in Finally closes it.
            Using rowsAffected As OleDbDataReader = cmd.ExecuteReader
                dt.Load(rowsAffected)
            End Using
            Return dt
        Catch ex As Exception
            logClass.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads outstanding collection, net amount and collection code of a sale bill in Pbillmast,
    ''' filtered by hospital and outlet, so a caller can check collection before deleting.
    ''' </summary>
    Public Function GetCashCollectedStatusForDelete(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable

        Dim _Cmd As New OleDbCommand
        Dim _Conn As New OleDbConnection
        Dim _logClass As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable

        Try
            _Conn.ConnectionString = _logClass.GetConnectionString()
            _Conn.Open()
            _Cmd.Connection = _Conn

            ' The single "?" in the IN list binds bmcslno as one value, so it matches exactly one
            ' serial number, which must equal the whole string.
            sSql = " SELECT  BMN_OUTCOLL ,BMN_NETAMT,BMC_COLLCNCODE FROM Pbillmast WHERE BMC_SLNO in (?)  and  MH_CODE = ? and  OU_CODE = ?  "
            _Cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            _Cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            _Cmd.Parameters.AddWithValue("?", If(oucode, ""))

            _Cmd.CommandText = sSql
            Using _Rdr = _Cmd.ExecuteReader
                dt.Load(_Rdr)
            End Using
            _Conn.Close()
            ' The result is set through the function name; the Finally block still runs before the
            ' method returns.
            GetCashCollectedStatusForDelete = dt
        Catch ex As Exception
            _logClass.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Cmd.Dispose()
            _Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same check against billmast for refund-side bills, also returning the cancel flag so the
    ''' caller can see whether the bill is already cancelled.
    ''' </summary>
    Public Function GetCashCollectedStatusForRefundForDelete(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable

        Dim _Cmd As New OleDbCommand
        Dim _Conn As New OleDbConnection
        Dim _logClass As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable

        Try
            _Conn.ConnectionString = _logClass.GetConnectionString()
            _Conn.Open()
            _Cmd.Connection = _Conn

            ' NVL reports a bill with no cancel flag as 'N', so the caller never sees a null
            ' BMC_CANCEL.
            sSql = " SELECT nvl(BMC_CANCEL,'N')BMC_CANCEL , BMN_OUTCOLL ,BMN_NETAMT FROM billmast WHERE BMC_SLNO in (?)  and  MH_CODE = ? and  OU_CODE = ?  "
            _Cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            _Cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            _Cmd.Parameters.AddWithValue("?", If(oucode, ""))

            _Cmd.CommandText = sSql
            Using _Rdr = _Cmd.ExecuteReader
                dt.Load(_Rdr)
            End Using
            _Conn.Close()
            GetCashCollectedStatusForRefundForDelete = dt
        Catch ex As Exception
            _logClass.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Cmd.Dispose()
            _Conn.Dispose()
        End Try
    End Function

End Class
