' Loads one receipt header with its detail lines into a DataTable, reading over an OLE DB
' connection whose connection string comes from AppSettings. The single function builds a fixed
' SQL text with one positional parameter, runs it through a data reader and returns the filled
' table. On any failure it writes a log entry through AppSettings and throws a wrapped exception.
' The command and connection are disposed in the Finally block whether the query succeeds or
' fails.
Imports Cylaza.Sysatro.CAS.CoreClass
Imports System.Data.OleDb
Imports Cylaza.Sysatro.Cas.Core.Utilities
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Partial Public Class RegistrationDAL


#Region "Get Patient Detail / Registration Saving  ----------------------------------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' rpcslno is matched against RECEIPTMAST.RPC_SLNO. The result has one row per detail line of
    ''' that receipt, zero rows when no header matches, and one row with null detail columns when
    ''' the header has no detail lines.
    ''' </summary>
    Function OPReceiptWithoutDoctor(ByVal rpcslno As String) As DataTable

        ' This AppSettings instance supplies the connection string and also does the error logging
        ' in the Catch block.
        Dim AppSettings As New AppSettings

        ' The command and connection are declared before Try so that Finally can dispose them.
        Dim oleCmd As OleDbCommand
        Dim oleConn As New OleDbConnection
        oleCmd = New OleDbCommand
        Dim dt As DataTable
        dt = New DataTable
        Dim StrQuery = ""

        Try

            oleConn.ConnectionString = AppSettings.GetConnectionString()
            oleConn.Open()
            oleCmd.Connection = oleConn
            StrQuery = " SELECT ""RECEIPTMAST"".""RPC_SLNO"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_ENT"",    "
            StrQuery &= "         ""RECEIPTMAST"".""CN_CODE"",    "
            StrQuery &= "         ""RECEIPTMAST"".""PT_NO"",    "
            StrQuery &= "         ""RECEIPTMAST"".""PTC_NAME"",    "
            StrQuery &= "         ""RECEIPTMAST"".""CU_CODE"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPN_COLLECTED"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPN_ADJPAID"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPN_ADJRECV"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPN_BALANCE"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPN_OUTSTAND"",    "
            StrQuery &= "         ""RECEIPTMAST"".""US_CODE"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_CANCEL"",    "
            StrQuery &= "         ""RECEIPTMAST"".""BL_CODE"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_PATIENT"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_FINYEAR"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_TYPE"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_COLLPRINT"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_CASHTYPE"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_NAME"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_ACCNO"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPD_CHQDATE"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_NO"",    "
            StrQuery &= "         ""RECEIPTMAST"".""VSC_SLNO"",    "
            StrQuery &= "         ""RECEIPTMAST"".""SA_CODE"",    "
            StrQuery &= "         ""RECEIPTMAST"".""INS_SLNO"",    "
            StrQuery &= "         ""RECEIPTMAST"".""SC_CODE"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPN_TOTDEDUCT"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPN_TOTCOPAYMENT"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPN_PTPAYABLE"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPN_CREDIT"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPN_CASH"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPN_CHEQUE"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPN_CARD"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_EMPCODE"",    "
            StrQuery &= "         ""RECEIPTMAST"".""CMT_CODE"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_CARDNO"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_CARDNAME"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPD_EXPDATE"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_MACHINE"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_OSUSER"",    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_MODULE"",    "
            ' nvl turns a null flag into 'N', so callers read 'N' instead of DBNull. The alias
            ' keeps the original column name in the DataTable.
            StrQuery &= "         nvl(rpc_inhouse,'N') rpc_inhouse,    "
            StrQuery &= "         ""RECEIPTMAST"".""RPC_OPDCODE"", "
            StrQuery &= "            ""RECEIPTMAST"".""RPC_CARDAPPCODE"", "
            StrQuery &= "            ""RECEIPTMAST"".""RPC_CCAUTHCODE"", "
            StrQuery &= "            ""RECEIPTMAST"".""RPN_COLLEDCASH"", "
            StrQuery &= "            ""RECEIPTMAST"".""RPN_BALANCECASHRETURN"", "
            ' Unqualified columns such as RPC_CUSTAPPROVALNO resolve only while their names exist
            ' in just one of the two tables.
            StrQuery &= "            RECEIPTMAST.rpc_canremarks,RPC_CUSTAPPROVALNO,RPD_CUSTAPPROVALDT, "
            StrQuery &= "            RECEIPTMAST.BMC_CANUSCODE,RECEIPTMAST.BMD_CANDATE,RPC_USERREMARKS, "
            StrQuery &= "             RECEIPTDETL.RP_NO ,  "
            StrQuery &= "        RECEIPTDETL.RPD_DATE ,  "
            StrQuery &= "        RECEIPTDETL.RPC_CNT ,   "
            StrQuery &= "        RECEIPTDETL.RPC_CACR ,   "
            StrQuery &= "        RECEIPTDETL.RPC_CODE ,   "
            StrQuery &= "        RECEIPTDETL.DO_CODE ,    "
            StrQuery &= "        RECEIPTDETL.PD_CODE ,    "
            StrQuery &= "        RECEIPTDETL.RPN_GROAMT ,  "
            StrQuery &= "        RECEIPTDETL.RPN_DISPER ,  "
            StrQuery &= "        RECEIPTDETL.RPN_DISAMT ,  "
            StrQuery &= "        RECEIPTDETL.RPN_NETAMT ,  "
            StrQuery &= "        RECEIPTDETL.RPN_REFUND ,  "
            StrQuery &= "        RECEIPTDETL.DA_CODE, "
            StrQuery &= "        RPC_SCHEME, "
            StrQuery &= "        RPN_DEDUCT,RPN_copayment , "
            StrQuery &= "        RPN_COPAYMENTPER , "
            ' Null OPC_SLNO and RPC_OPPAKAGE values come back as 'N', the same way as rpc_inhouse.
            StrQuery &= "        nvl(OPC_SLNO, 'N') OPC_SLNO , "
            StrQuery &= "        RPN_RATE, "
            StrQuery &= "        RECEIPTDETL.MH_CODE, "
            StrQuery &= "        RECEIPTDETL.DC_CODE, "
            StrQuery &= "        RECEIPTDETL.RPC_OPPKCODE, "
            StrQuery &= "        NVL(RECEIPTDETL.RPC_OPPAKAGE,'N') RPC_OPPAKAGE, "
            StrQuery &= "        RECEIPTDETL.RPN_ACTUAL "
            StrQuery &= "    FROM ""RECEIPTMAST""  ,RECEIPTDETL "
            ' The (+) marker on the RECEIPTDETL side makes this an outer join that keeps the
            ' header row. A receipt with three detail lines yields three rows that repeat the
            ' header columns.
            StrQuery &= "   WHERE (   RECEIPTDETL.RPC_SLNO (+)=RECEIPTMAST.RPC_SLNO "
            ' The "?" is a positional OLE DB placeholder. The value is bound by its order in
            ' Parameters, not by the name given to AddWithValue.
            StrQuery &= "   AND RECEIPTMAST.RPC_SLNO = ? )      "
            oleCmd.CommandText = StrQuery
            ' A Nothing serial is replaced by String.Empty before it is bound.
            oleCmd.Parameters.AddWithValue("?", If(rpcslno, String.Empty))

            dt.Clear()
            Using rd As OleDbDataReader = oleCmd.ExecuteReader

                ' Load reads every row and takes the column names from the reader schema, so the
                ' names follow the SELECT list and its aliases.
                dt.Load(rd)

            End Using

            oleConn.Close()

            Return dt
        Catch ex As Exception

            ' The log text combines the declaring type, the method name, the exception message and
            ' the current HTTP request's raw URL, and the exception object is passed along as
            ' well.
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException, while callers see only the generic
            ' message.
            Throw New Exception("Failed ", ex)
        Finally
            ' Finally also runs after the Return and after the rethrow, so the command and
            ' connection are released on every path.
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try

    End Function

#End Region

End Class
