' Loads the post-operative medication orders recorded against a patient's operation notes into a
' DataTable. A single method reads the connection string and a clinical user schema prefix from
' AppSettings, opens an OLE DB connection and starts a transaction. It then builds an Oracle-style
' join query and narrows it by the sPrev and OtCode arguments to one note, the latest note, or
' every earlier note. The rows are loaded into a DataTable and the transaction is committed. On
' any exception inside the Try block, the transaction is rolled back, the error is logged through
' SaveTextToFile, and Nothing is returned.
Option Explicit On
Imports System
Imports System.Data

Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Math
Imports System.IO


Imports Cylaza.Sysatro.CAS.DAL
Partial Public Class OperationNotesDAL

    ''' <summary>
    ''' Callers must test the result for Nothing. With the defaults, only orders whose note code
    ''' equals 0 are returned.
    ''' </summary>
    Public Function GetPostOperativeOrders(ByVal Ptno As String, Optional ByVal OtCode As Long = 0, Optional ByVal sPrev As String = "N") As DataTable

        Dim obj As New AppSettings
        Dim dtPostOrders As New DataTable
        ' sClinicalUser is not declared in this method. Its value is pasted directly in front of
        ' three table names in the FROM clause.
        sClinicalUser = obj.GetClinicalUser
        Dim cn As New System.Data.OleDb.OleDbConnection

        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim tran As System.Data.OleDb.OleDbTransaction
        cn.ConnectionString = obj.GetConnectionString()
        cn.Open()
        cmd.Connection = cn
        tran = cn.BeginTransaction()
        ' While a local transaction is pending on an OLE DB connection, a command must be enlisted
        ' in that transaction before it can execute, even for a read.
        cmd.Transaction = tran

        Try
            Dim sSql As String
            Dim dtPostOp As DataTable


            ' The constant columns, such as 0 DS_SLNO and 'N' Favourite, give the table a fixed
            ' column layout. The (+) markers make the dosage, route and unit lookups outer joins.
            ' MEDDESC and doctor are inner joins, so an order without a matching item or doctor
            ' row is dropped. DECODE turns the H, D, W and M codes into words, and any other code
            ' becomes an empty string.
            sSql = " SELECT " & _
                       "OPERATIONNOTES.OTNOTE_CODE,0 DS_SLNO," & _
                     "     OTPOSTORDERS.IT_CODE ItemCode," & _
                     "     OTPOSTORDERS.VSN_NUMBER Total_Qty," & _
                     "     OTPOSTORDERS.VSN_DAYS Period," & _
                     "     OTPOSTORDERS.VSC_MEDICINE GenericName," & _
                     "     OTPOSTORDERS.BRAND_NAME MedicineName," & _
                     "     OTPOSTORDERS.REMARKS," & _
                     "     OPERATIONNOTES.IP_NO," & _
                     "     OPERATIONNOTES.PT_NO," & _
                     "     'N' DSC_ONLINEYESNO," & _
                     "     DOSAGEMAST.DSC_DESC Frequency," & _
                     "     OTPOSTORDERS.MR_CODE RouteCode," & _
                     "     MEDROUTE.MR_DESC Route," & _
                     "     MEDDESC.ITN_MRP Mrp," & _
                     "     DECODE (OTPOSTORDERS.OTC_PERIODTYPE, 'H', 'Hours', 'D', 'Days', 'W', 'Weeks', 'M', 'Months','') PeriodTypeDesc," & _
                     "     OTPOSTORDERS.VSN_ORDER ItemSlno," & _
                     "     OTPOSTORDERS.CM_CODE GenericCode," & _
                     "     NVL(DOSAGEMAST.DURATION,1) DURATION," & _
                     "     NVL(MEDDESC.ITN_QTY,1) ITN_QTY," & _
                     "     NVL(VSN_QTY,0) Dosage," & _
                     "     NVL(DOSAGEMAST.QTY,1) QTY," & _
                     "     OTPOSTORDERS.DS_CODE FrequencyCode," & _
                     "     OTPOSTORDERS.UN_CODE UomCode ," & _
                     "     UOM.UNC_ALIAS UOM," & _
                     "     OTPOSTORDERS.OTC_STRENGTH Strength," & _
                     "     OTPOSTORDERS.RM_CODE RemarkCode," & _
                     "     NVL(OTPOSTORDERS.OTC_PERIODTYPE,0) PeriodType," & _
                     "     to_char(nvl(OTPOSTORDERS.EDT_DATE,OPERATIONNOTES.OT_DATE),'dd/MM/yyyy hh:mi:ss AM')  PrescDate," & _
                     "     OPERATIONNOTES.OT_DATE MedDate," & _
                     "    'N' MultiFrequency,0 Billed,'' DR_SLNO,0 Cancelled,'N' Multidosage,'' Time,'' Status, " & _
                      "     '' FM_CODE,'' Mark,'false' OnceOnly,'N' Favourite,'N' ISCONSUMABLE," & _
                      "'' catgalias,'N' AutoTimeChange,'N' changeqty,0 opn_key,'false' MultipleFreq,OTPOSTORDERS.RM_CODE RmCode, " & _
                      "     doc_name doctorname,Meddesc.ITC_STATUS INTMEDSTATUS,'Y' IMC_STATUS " & _
                       "   FROM " & sClinicalUser & "OPERATIONNOTES," & _
                       "     " & sClinicalUser & "OTPOSTORDERS," & _
                       "     " & sClinicalUser & "DOSAGEMAST," & _
                       "     MEDROUTE," & _
                       "     MEDDESC," & _
                       "     UOM,doctor" & _
                     "   WHERE (OTPOSTORDERS.OTNOTE_CODE  = OPERATIONNOTES.OTNOTE_CODE)" & _
                     "   AND (DOSAGEMAST.DS_CODE(+)        = OTPOSTORDERS.DS_CODE)" & _
                     "   AND (MEDROUTE.MR_CODE(+)                       = OTPOSTORDERS.MR_CODE)" & _
                     "   AND (MEDDESC.IT_CODE                           = OTPOSTORDERS.IT_CODE)" & _
                      "   AND (doctor.do_code             = OTPOSTORDERS.do_code)" & _
                     "   AND (OTPOSTORDERS.UN_CODE = UOM.UN_CODE(+))" & _
                       "   AND (OPERATIONNOTES.PT_NO       = ?)"
            ' OLE DB binds ? placeholders by position, not by name, so the AddWithValue calls must
            ' follow the order of ? in the text. A Nothing patient number is sent as an empty
            ' string.
            cmd.Parameters.AddWithValue("@PT_NO", If(Ptno, ""))

            ' For example, sPrev "Y" with OtCode 0 returns the patient's highest note code. sPrev
            ' "Y" with OtCode 120 returns every note below 120. Any other sPrev returns only the
            ' note equal to OtCode.
            If sPrev = "Y" Then
                If OtCode = 0 Then
                    sSql = sSql & "   AND (OPERATIONNOTES.OTNOTE_CODE   in (select max(OTNOTE_CODE) from " & sClinicalUser & "OPERATIONNOTES where OPERATIONNOTES.PT_NO= ?))"
                    ' This is the second ? in the text, so it must be the second parameter added.
                    cmd.Parameters.AddWithValue("@PT_NO2", If(Ptno, ""))
                Else
                    ' OtCode is a Long, so only digits are concatenated into the SQL.
                    sSql = sSql & "   AND (OPERATIONNOTES.OTNOTE_CODE     < " & OtCode & ")"
                End If
            Else
                sSql = sSql & "   AND (OPERATIONNOTES.OTNOTE_CODE     = " & OtCode & ")"
            End If

            ' When several notes match, rows are sorted only by VSN_ORDER, so orders from
            ' different notes can interleave.
            sSql = sSql & "   ORDER BY OTPOSTORDERS.VSN_ORDER"

            cmd.CommandText = sSql

            dtPostOp = New DataTable
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtPostOp.Load(dr)
                dr.Close()
            End Using

            tran.Commit()
            cn.Close()

            GetPostOperativeOrders = dtPostOp
        Catch ex As Exception
            tran.Rollback()
            ' The logged path is read from HttpContext.Current.Request, so this line depends on
            ' running inside a web request.
            obj.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetPostOperativeOrders = Nothing
        Finally
            cmd.Dispose()
            ' Disposing the connection closes it on the Catch path as well, where Close was never
            ' reached.
            cn.Dispose()
        End Try

    End Function

End Class
