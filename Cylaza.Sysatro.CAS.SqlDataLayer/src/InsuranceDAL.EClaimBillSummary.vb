' Loads a summary of e-claim remittance lines for a range of submission dates. Remittances in the
' range form a CTE, and rows from the denial and fully-paid tables joined to it are combined with
' UNION ALL, then sorted by module and bill number. Optional insurer and TPA codes add
' master-table joins and equality filters. When the hospital HOC flag is "Y", every branch is also
' limited to the session's HoCode. The rows go into a DataTable; any exception is logged and
' Nothing is returned.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class InsuranceDAL

    ''' <summary>
    ''' An empty InsCodepas or TpaCode means that code is not filtered. The result is a DataTable,
    ''' or Nothing after an error.
    ''' </summary>
    Public Function GetEClaimBIllSummary(fdte As Date, tdte As Date, Optional InsCodepas As String = "", Optional TpaCode As String = "")
        Dim Lsinslist As String
        Dim esh As New AppSettings
        Dim dtb As DataTable
        Dim ds As IndentHospitalSettingsDto
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        Dim Isho As String
        Dim Cond As String
        Dim Qry As String = ""
        Dim InsQry As String = ""
        dtb = New DataTable
        ds = New IndentHospitalSettingsDto
        ' Isho decides whether each query part gets an mh_code filter bound to the session HoCode.
        Isho = GetHospitalHOC()
        Try
            con.ConnectionString = esh.GetConnectionString()
            con.Open()
            cmd.Connection = con
            InsQry = "Select listagg(In_Code,',')  within group  (order by in_code) incode From Insurancemaster "
            InsQry &= "     Where Nvl(Inc_Status,'N') = 'Y' and Nvl(Inc_Billmode,'I') In ('I','B') "
            cmd.CommandText = InsQry
            ' When no insurer matches, the scalar is DBNull and Lsinslist stays unset.
            If (Not IsDBNull(cmd.ExecuteScalar)) Then
                Lsinslist = cmd.ExecuteScalar()
            End If
            If Lsinslist <> "" And Lsinslist <> Nothing Then
                ' Quoting example: "A01,B02" becomes "A01','B02", then the leading and trailing
                ' quotes give "'A01','B02'" for the IN list kept in Cond.
                Lsinslist = Lsinslist.Replace(",", "','")
                Lsinslist = Lsinslist.Insert(0, "'")
                Dim Pos As Integer = Lsinslist.Length
                Lsinslist = Lsinslist.Insert(Pos, "'")
                Cond = " AND INSURANCEMASTER.IN_CODE IN (" & Lsinslist & ")"
            End If
            ' The ECLAIMREM CTE keeps remittances submitted between fdte and tdte inclusive,
            ' compared as dd/MM/yyyy dates; both union branches join to it on rem_no.
            Qry = "with ECLAIMREM as (SELECT REM_NO,REC_COUNT "
            Qry &= "FROM ECLAIMREMITANCE "
            Qry &= "where ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & "','dd/MM/yyyy ') "
            Qry &= "AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & "','dd/MM/yyyy ')"
            If Isho = "Y" Then
                ' OleDb binds ? markers by position, not by name, so the AddWithValue calls must
                ' follow marker order in Qry: CTE HoCode, then denial HoCode, InsCode and TpaCode,
                ' then fully-paid HoCode, InsCode and TpaCode.
                Qry &= " AND ECLAIMREMITANCE.mh_code=? "
                cmd.Parameters.AddWithValue("HoCode1", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            Qry &= " ) "
            Qry &= " SELECT Rownum Slno1,"
            ' Partition BY 1 makes a single partition, so slno numbers the whole result in Module
            ' order.
            Qry &= " ROW_NUMBER() OVER (Partition BY 1 ORDER BY Module) slno,"
            Qry &= "  REC_COUNT,"
            Qry &= "  Module,"
            ' Skips the first four characters and keeps up to ten: "XXXX12345" gives "12345".
            Qry &= " SUBSTR(BillNo,5,10) BillNo,"
            Qry &= " Copay,"
            Qry &= " Netamount,"
            Qry &= "  Rej"
            Qry &= "          FROM "
            Qry &= " (SELECT "
            Qry &= "  REC_COUNT,"
            Qry &= "  Module,"
            Qry &= "  BillNo,"
            Qry &= " Copay,"
            ' Denied rows report netamount as net plus copay, with nulls as zero: net 80 and copay
            ' 20 give 100.
            Qry &= " (NVL(netamount,0)) + (NVL(copay,0)) netamount,"
            Qry &= " ((NVL(netamount,0))+ (NVL(copay,0))-NVL(Copay,0)) Rej"
            Qry &= "       FROM Eclaimdenial,"
            Qry &= "        ECLAIMDENIALCODE,"
            ' A master table joins FROM only when its filter is used, so it is never left
            ' unjoined.
            If TpaCode <> "" Then
                Qry &= "        tpamaster,"
            End If
            If InsCodepas <> "" Then
                Qry &= "        INSURANCEMASTER,"
            End If
            Qry &= "        ECLAIMREM"
            Qry &= "  WHERE "
            Qry &= "   trim(Eclaimdenial.DenialCode)=trim(ECLAIMDENIALCODE.DENIAL_CODE)"
            Qry &= "  AND Eclaimdenial.rem_no          =ECLAIMREM.rem_no"
            If Isho = "Y" Then
                Qry &= " AND Eclaimdenial.mh_code=? "
                cmd.Parameters.AddWithValue("HoCode2", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            If InsCodepas <> "" Then
                Qry &= "  AND INSURANCEMASTER.IN_CODE=Eclaimdenial.IN_CODE"
                Qry &= " AND INSURANCEMASTER.IN_CODE =?"
                cmd.Parameters.AddWithValue("InsCode1", InsCodepas)
            End If
            If TpaCode <> "" Then
                Qry &= " AND tpamaster.tp_CODE=Eclaimdenial.tp_CODE"
                Qry &= " AND tpamaster.TP_CODE=?"
                cmd.Parameters.AddWithValue("TpaCode1", TpaCode)
            End If
            Qry &= "       UNION ALL "
            Qry &= " SELECT "
            Qry &= "  REC_COUNT,"
            Qry &= " Module,"
            Qry &= "  BillNo,"
            ' Fully paid rows carry the net amount as both Copay and Netamount, and Rej is zero.
            Qry &= "  NVL(Netamount,0) Copay,"
            Qry &= "  NVL(Netamount,0) Netamount,"
            Qry &= "   0 Rej "
            Qry &= "        FROM ECLAIMFULLYPAID,"
            Qry &= "          ECLAIMREM"
            If TpaCode <> "" Then
                Qry &= "        ,tpamaster"
            End If
            If InsCodepas <> "" Then
                Qry &= "        ,INSURANCEMASTER"
            End If
            Qry &= " WHERE "
            Qry &= "    ECLAIMFULLYPAID.rem_no   =ECLAIMREM.rem_no"
            If Isho = "Y" Then
                Qry &= " AND ECLAIMFULLYPAID.mh_code=? "
                cmd.Parameters.AddWithValue("HoCode3", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            If InsCodepas <> "" Then
                Qry &= "  AND INSURANCEMASTER.IN_CODE=ECLAIMFULLYPAID.IN_CODE"
                Qry &= " AND INSURANCEMASTER.IN_CODE =?"
                cmd.Parameters.AddWithValue("InsCode2", InsCodepas)
            End If
            If TpaCode <> "" Then
                Qry &= " AND tpamaster.tp_CODE=ECLAIMFULLYPAID.tp_CODE"
                Qry &= " AND tpamaster.TP_CODE=?"
                cmd.Parameters.AddWithValue("TpaCode2", TpaCode)
            End If
            ' Closes the inline view, so the outer ORDER BY sorts the rows of both branches
            ' together.
            Qry &= ") "
            Qry &= " ORDER BY Module,"
            Qry &= " BillNo"
            cmd.CommandText = Qry
            ' Load reads every row before the reader is disposed.
            Using rdo As OleDbDataReader = cmd.ExecuteReader
                dtb.Load(rdo)
            End Using
            con.Close()
            Return dtb
        Catch ex As Exception
            ' Logs the class, method, message and request URL, which needs HttpContext.Current.
            ' Callers get Nothing and must check for it.
            esh.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType().Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs after both success and failure, releasing the command and connection.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
End Class
