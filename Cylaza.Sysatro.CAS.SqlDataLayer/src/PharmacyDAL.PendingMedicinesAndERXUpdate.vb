' Reads and writes pharmacy records over OLE DB: open return requisitions for a pharmacy, active
' outlets, batches nearing expiry and a return-detail serial lookup, plus two transactional saves
' that cancel requisitions and amend e-prescription medicines and diagnoses. Every method opens
' its own connection from AppSettings, builds its SQL text and binds ? markers in the order they
' appear, since OLE DB matches them by position. Readers load the whole result into a DataTable.
' The two savers reuse one command inside one transaction and clear its parameters before each
' statement. On any exception every method logs through AppSettings.SaveTextToFile and returns
' Nothing, or False for the savers, and its Finally disposes the command and connection.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Partial Public Class PharmacyDAL

    ''' <summary>
    ''' Lists return requisitions of one pharmacy that are not cancelled, not closed and have no
    ''' MRC_SLNO. Each row carries the patient name prefixed by salutation, the outlet name in
    ''' initial caps and the patient image name. Nothing means a failure; an empty table means no
    ''' open requisition.
    ''' </summary>
    Public Function GetPendingPharmacyMedicinesDetails(ByVal phcode As String, ByVal filter As String) As DataTable
        Dim clsAppSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim con As New OleDbConnection()
        Dim sqlstring As String = ""
        Dim dt As New DataTable()
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sqlstring = "  SELECT MRETREQMAST.OU_CODE,    "
            sqlstring = sqlstring & "         MRETREQMAST.MRQ_SLNO,    "
            sqlstring = sqlstring & "         MRETREQMAST.MRQ_NO,    "
            ' Twelve-hour clock with AM/PM, so a time of 14:05:09 shows as 02:05:09 PM.
            sqlstring = sqlstring & "         to_char(MRETREQMAST.MRD_DATE,'dd/mm/yyyy hh:mi:ss AM') AS MRD_DATE,    "
            sqlstring = sqlstring & "         MRETREQMAST.MRC_CACR,    "
            sqlstring = sqlstring & "         MRETREQMAST.PT_NO,    "
            sqlstring = sqlstring & "         MRETREQMAST.IP_NO,    "
            sqlstring = sqlstring & "         MRETREQMAST.BD_CODE,    "
            sqlstring = sqlstring & "         MRETREQMAST.DO_CODE,    "
            sqlstring = sqlstring & "         MRETREQMAST.MRC_CANCEL,    "
            sqlstring = sqlstring & "         MRETREQMAST.MRC_CLOSE,    "
            sqlstring = sqlstring & "         MRETREQMAST.MRC_SLNO,    "
            sqlstring = sqlstring & "         MRETREQMAST.US_CODE,    "
            sqlstring = sqlstring & "         MRETREQMAST.MRC_FINYEAR,    "
            sqlstring = sqlstring & "         MRETREQMAST.MRD_CANDATE,   "
            sqlstring = sqlstring & "         MRETREQMAST.MRC_REQBY,salutation.SAC_ALIAS || ' '||PATIENT.PTC_PTNAME PTC_PTNAME,    "
            sqlstring = sqlstring & "         MRETREQMAST.PH_CODE,ipadmiss.ptc_ptname, initcap(outlet.OUC_DESC) OUC_DESC,patient.PTC_PATIENTIMAGENAME as PtPhoto, "
            sqlstring = sqlstring & "         MRETREQMAST.MRC_REMARK "
            sqlstring = sqlstring & "    FROM MRETREQMAST,ipadmiss,outlet,patient,salutation    "
            ' All three nulls are required, so a requisition drops out once it is cancelled,
            ' closed or given an MRC_SLNO.
            sqlstring = sqlstring & "WHERE MRETREQMAST.MRC_CANCEL IS NULL  AND  "
            sqlstring = sqlstring & "        mretreqmast.mrc_close is null AND "
            sqlstring = sqlstring & "        MRETREQMAST.MRC_SLNO IS NULL  AND  "
            ' Outer joins keep requisitions that lack an admission, patient, outlet or salutation
            ' row. The missing columns come back null, and a missing salutation leaves PTC_PTNAME
            ' as the patient name with a leading space.
            sqlstring = sqlstring & "     MRETREQMAST.ip_NO=ipadmiss.ip_no(+) and MRETREQMAST.pt_no=patient.pt_no(+) and "
            sqlstring = sqlstring & "     MRETREQMAST.ou_code=outlet.ou_code(+) and patient.sa_code=salutation.sa_code(+) and  "
            sqlstring = sqlstring & "     MRETREQMAST.PH_CODE=? "
            ' Bound as the first and only marker, so the filter appended below must add no ?
            ' markers of its own.
            AddTextParameter(cmd, phcode)
            ' The filter is raw SQL placed straight after the pharmacy condition and before ORDER
            ' BY, so it needs a leading AND and a trailing space. A Nothing filter throws on
            ' Length, and the method then returns Nothing.
            If filter.Length > 0 Then
                sqlstring += filter
            End If
            ' Highest request number first.
            sqlstring = sqlstring & "order by mretreqmast.mrq_no desc "
            cmd.CommandText = sqlstring
            Using r As OleDbDataReader = cmd.ExecuteReader
                dt.Load(r)
            End Using
            Return dt
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing signals failure, distinct from an empty table.
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists outlets whose status is 'Y', sorted by description; outlets with any other status
    ''' never appear.
    ''' </summary>
    Public Function GetOutlet() As DataTable
        Dim clsAppSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim con As New OleDbConnection()
        Dim sqlstring As String = ""
        Dim dt As New DataTable()
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sqlstring = "   SELECT  OUTLET.OUC_DESC ,           "
            sqlstring = sqlstring & "   OUTLET.OU_CODE ,            "
            sqlstring = sqlstring & "   OUTLET.OUC_ALIAS ,        "
            sqlstring = sqlstring & "   OUTLET.OUC_STATUS ,            "
            sqlstring = sqlstring & "   OUTLET.OUC_STOCK   "
            sqlstring = sqlstring & "   FROM OUTLET      WHERE ( OUTLET.OUC_STATUS = 'Y' )   "
            sqlstring = sqlstring & "   ORDER BY OUTLET.OUC_DESC          ASC   "
            cmd.CommandText = sqlstring
            Using r As OleDbDataReader = cmd.ExecuteReader
                dt.Load(r)
            End Using
            Return dt
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Cancels pending return requisitions and logs each cancellation in one transaction. Either
    ''' every requisition in the list is cancelled and logged, or any failure rolls everything back
    ''' and returns False. An empty list commits nothing and returns True.
    ''' </summary>
    Public Function UpdatePendingMedicineDetails(ByVal mhcode As String, ByVal machine As String, ByVal user As String, ByVal List As List(Of PendingMedicineDto)) As Boolean
        Dim cmd As New OleDbCommand()
        Dim con As New OleDbConnection()
        Dim clsAppSettings As New AppSettings()
        Dim SqlString As String = ""
        Dim sslno As String = ""
        Dim result As Integer = 0
        ' Declared outside Try so the Catch can roll back; it stays Nothing if the failure happens
        ' before BeginTransaction.
        Dim trSavePrescriptionDetails As OleDbTransaction = Nothing
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            SqlString = ""
            sslno = ""
            result = 0
            '-----Begin Transaction
            trSavePrescriptionDetails = con.BeginTransaction()

            ' The command must carry the transaction, because OLE DB rejects commands run without
            ' it on a connection with a pending transaction.
            cmd.Transaction = trSavePrescriptionDetails
            For Each obj As PendingMedicineDto In List
                Dim dtlist As PendingMedicineDto = obj

                ' The cancel flag takes the DTO's MRC_CLOSE value and the cancel date takes the
                ' database clock. Once MRC_CANCEL holds a value, the requisition no longer matches
                ' GetPendingPharmacyMedicinesDetails.
                SqlString = " UPDATE MRETREQMAST SET MRC_CANCEL = ?, mrd_candate = sysdate WHERE MRQ_SLNO = ? "
                cmd.CommandText = SqlString
                ' Cleared before each statement because the command is reused and OLE DB binds by
                ' position; leftover values would shift every marker.
                cmd.Parameters.Clear()
                AddTextParameter(cmd, dtlist.MRC_CLOSE)
                AddTextParameter(cmd, dtlist.MRQ_SLNO)
                ' Row counts are not checked, so a serial that matches no row still counts as
                ' success.
                result = cmd.ExecuteNonQuery()
                ' Detail rows of the same requisition get the same cancel flag, so master and
                ' details agree.
                SqlString = "  update MRETREQDETL SET MRC_CANCEL = ? WHERE MRQ_SLNO =?   "
                cmd.CommandText = SqlString
                cmd.Parameters.Clear()
                AddTextParameter(cmd, dtlist.MRC_CLOSE)
                AddTextParameter(cmd, dtlist.MRQ_SLNO)
                result = cmd.ExecuteNonQuery()
                ' Values run in column order: fixed module, database time, fixed type, an empty
                ' APC_BEFORE and DA_CODE (stored as NULL by Oracle), action 'C' and the module
                ' source, with eight bound markers for the rest.
                SqlString = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_TYPE , APC_BEFORE , APC_ACTION , APC_AFTER , "
                SqlString = SqlString & "  PT_NO , US_CODE , APC_REASON , DA_CODE , CREATED_US_CODE , APC_MHCODE , APC_MACHINE , APC_OSUSER , APC_MODULEFROM ) "
                SqlString = SqlString & "  VALUES ( 'PH' , SYSDATE , "
                SqlString = SqlString & " 'PENDING MEDICINE RETURN' , '" & "" & "' , 'C' , "
                SqlString = SqlString & "  ? , ? , ? , "
                SqlString = SqlString & "   ? , '" & "" & "' ,  ? ,  ? , ? , ? , 'WebPharmacy' )  "
                cmd.CommandText = SqlString
                cmd.Parameters.Clear()
                ' APC_AFTER text; for example, patient number P100 gives 'CANCELLED PENDING
                ' MEDICINE RETURN REQUISITION OF P100'.
                AddTextParameter(cmd, "CANCELLED PENDING MEDICINE RETURN REQUISITION OF " & dtlist.PT_NO)
                AddTextParameter(cmd, dtlist.PT_NO)
                ' The closing user's code fills both US_CODE and, three markers later,
                ' CREATED_US_CODE.
                AddTextParameter(cmd, dtlist.MRC_CLOSEDUSCODE)
                AddTextParameter(cmd, dtlist.APC_REASON)
                AddTextParameter(cmd, dtlist.MRC_CLOSEDUSCODE)
                ' mhcode, machine and user go to APC_MHCODE, APC_MACHINE and APC_OSUSER in that
                ' order.
                AddTextParameter(cmd, mhcode)
                AddTextParameter(cmd, machine)
                AddTextParameter(cmd, user)
                result = cmd.ExecuteNonQuery()
            Next
            ' Commit the transaction.
            trSavePrescriptionDetails.Commit()
            ' Closed before returning; the Finally still disposes both objects.
            con.Close()
            Return True
        Catch ex As Exception
            ' Rollback the transaction.
            If trSavePrescriptionDetails IsNot Nothing Then
                ' Rollback undoes every requisition updated in earlier iterations, not just the
                ' failing one.
                If trSavePrescriptionDetails IsNot Nothing Then trSavePrescriptionDetails.Rollback()
            End If
            clsAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Runs the same active-outlet query as GetOutlet and returns the same columns in the same
    ''' order.
    ''' </summary>
    Public Function SelectPendingMedicineForAppLog() As DataTable

        Dim clsAppSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim con As New OleDbConnection()
        Dim sqlstring As String = ""
        Dim dt As New DataTable()
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sqlstring = "   SELECT  OUTLET.OUC_DESC ,           "
            sqlstring = sqlstring & "   OUTLET.OU_CODE ,            "
            sqlstring = sqlstring & "   OUTLET.OUC_ALIAS ,        "
            sqlstring = sqlstring & "   OUTLET.OUC_STATUS ,            "
            sqlstring = sqlstring & "   OUTLET.OUC_STOCK   "
            sqlstring = sqlstring & "   FROM OUTLET      WHERE ( OUTLET.OUC_STATUS = 'Y' )   "
            sqlstring = sqlstring & "   ORDER BY OUTLET.OUC_DESC          ASC   "
            cmd.CommandText = sqlstring
            Using r As OleDbDataReader = cmd.ExecuteReader
                dt.Load(r)
            End Using
            Return dt
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Saves e-prescription medicine edits and then diagnosis changes in one transaction. Any
    ''' exception, including a Nothing item code, rolls back both lists and returns False.
    ''' </summary>
    Public Function UpdateERXMedicineDetails(ByVal ListDiagnosis As List(Of ERXDTO), ByVal ListMedicineDetails As List(Of ERXDTO)) As Boolean
        Dim cmd As New OleDbCommand()
        Dim con As New OleDbConnection()
        Dim clsAppSettings As New AppSettings()
        Dim SqlString As String = ""
        Dim drslno As String = ""
        Dim result As Integer = 0
        Dim trSavePrescriptionDetails As OleDbTransaction = Nothing
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            SqlString = ""
            drslno = ""
            result = 0
            '-----Begin Transaction
            trSavePrescriptionDetails = con.BeginTransaction()

            cmd.Transaction = trSavePrescriptionDetails
            SqlString = "SELECT MAX(DR_SLNO) FROM " & "ERXPREAUTHDIAGNOSIS" & "  "
            cmd.CommandText = SqlString
            Dim maxslno As Object = cmd.ExecuteScalar
            If maxslno IsNot Nothing AndAlso Not IsDBNull(maxslno) Then
                drslno = maxslno
                Dim slno As String = drslno.Remove(0, 2)
                Dim insservslno As Integer = Convert.ToInt32(slno) + 1
                drslno = insservslno.ToString.Insert(0, HttpContext.Current.Session("HoCode"))
            End If

            ' Each medicine row is found by its DR_SLNO and the item code it had when loaded
            ' (preitCode).
            For Each obj As ERXDTO In ListMedicineDetails
                Dim dtlist As ERXDTO = obj
                cmd.Parameters.Clear()
                ' Codes are compared ignoring case and surrounding spaces. If they are equal, only
                ' the dosage, duration, quantity, rate, days, ACT_CODE and discount columns
                ' change, and the row is matched on itCode. Either code being Nothing throws here
                ' and rolls back the whole save.
                If dtlist.itCode.ToUpper.Trim = dtlist.preitCode.ToUpper.Trim Then
                    SqlString = " UPDATE PATDRGREQDET SET  "
                    SqlString = SqlString & "  DOSAGE = ?, "
                    SqlString = SqlString & "  DURATION = ?, "
                    SqlString = SqlString & "  DRN_QTY = ?, "
                    SqlString = SqlString & "  ITN_RATE = ?, "
                    SqlString = SqlString & "  DAYS = ?, "
                    SqlString = SqlString & "  ACT_CODE = ?, "
                    SqlString = SqlString & "  PTN_DISPER = ?, "
                    SqlString = SqlString & "  PTN_DISAMT = ? "
                    SqlString = SqlString & " WHERE DR_SLNO       = ? "
                    SqlString = SqlString & " AND  IT_CODE = ? "
                    AddTextParameter(cmd, dtlist.dosage)
                    AddTextParameter(cmd, dtlist.duration)
                    AddTextParameter(cmd, dtlist.drnQty)
                    AddTextParameter(cmd, dtlist.itnRate)
                    AddTextParameter(cmd, dtlist.days)
                    AddTextParameter(cmd, dtlist.ActCode)
                    AddTextParameter(cmd, dtlist.disPerc)
                    AddTextParameter(cmd, dtlist.discAmt)
                    AddTextParameter(cmd, dtlist.drslno)
                    AddTextParameter(cmd, dtlist.itCode)

                Else
                    ' The item was swapped: IT_CODE is overwritten with the new code and the WHERE
                    ' uses the old one. For example, preitCode 'A1' and itCode 'A2' turn the row
                    ' for A1 into A2.
                    SqlString = " UPDATE PATDRGREQDET SET  "
                    SqlString = SqlString & "   IT_CODE = ?, "
                    SqlString = SqlString & "  DOSAGE = ?, "
                    SqlString = SqlString & "  DURATION = ?, "
                    SqlString = SqlString & "  DRN_QTY = ?, "
                    SqlString = SqlString & "  ITN_RATE = ?, "
                    SqlString = SqlString & "  DAYS = ?, "
                    SqlString = SqlString & "  ACT_CODE = ?, "
                    SqlString = SqlString & "  PTN_DISPER = ?, "
                    SqlString = SqlString & "  PTN_DISAMT = ? "
                    SqlString = SqlString & " WHERE DR_SLNO       = ? "
                    SqlString = SqlString & " AND  IT_CODE = ? "
                    AddTextParameter(cmd, dtlist.itCode)
                    AddTextParameter(cmd, dtlist.dosage)
                    AddTextParameter(cmd, dtlist.duration)
                    AddTextParameter(cmd, dtlist.drnQty)
                    AddTextParameter(cmd, dtlist.itnRate)
                    AddTextParameter(cmd, dtlist.days)
                    AddTextParameter(cmd, dtlist.ActCode)
                    AddTextParameter(cmd, dtlist.disPerc)
                    AddTextParameter(cmd, dtlist.discAmt)
                    AddTextParameter(cmd, dtlist.drslno)
                    AddTextParameter(cmd, dtlist.preitCode)

                End If
                ' Set after both branches so one execute call serves either statement.
                cmd.CommandText = SqlString
                cmd.ExecuteNonQuery()
            Next
            ' Flags are tested in the order IsSaved, IsRemoved, IsEdited, so only the first true
            ' one acts; an item with none set is skipped.
            For Each obj2 As ERXDTO In ListDiagnosis
                Dim objDET As ERXDTO = obj2
                ' Inserts use the current type and code, while removals and edits below find the
                ' stored row through the original ORG_ pair.
                If objDET.IsSaved Then
                    SqlString = "INSERT INTO ERXPREAUTHDIAGNOSIS(" & " "
                    SqlString = SqlString & " DR_SLNO, DIA_TYPE, DIA_CODE) "
                    SqlString = SqlString & " VALUES (?,?,?)"
                    cmd.CommandText = SqlString
                    cmd.Parameters.Clear()
                    AddTextParameter(cmd, Trim(objDET.drslno))
                    AddTextParameter(cmd, Trim(objDET.DIA_TYPE))
                    AddTextParameter(cmd, Trim(objDET.DIA_CODE))
                    'Insert diesease
                    cmd.ExecuteNonQuery()
                ElseIf objDET.IsRemoved Then
                    ' Deletes only the row that matches DR_SLNO, the original type and the
                    ' original code.
                    SqlString = "Delete From " & "ERXPREAUTHDIAGNOSIS" & " Where DR_SLNO =? and  DIA_TYPE = ?  and  DIA_CODE = ? "
                    cmd.CommandText = SqlString
                    cmd.Parameters.Clear()
                    AddTextParameter(cmd, Trim(objDET.drslno))
                    AddTextParameter(cmd, Trim(objDET.ORG_DIA_TYPE))
                    AddTextParameter(cmd, Trim(objDET.ORG_DIA_CODE))
                    'Delete  diesease type
                    cmd.ExecuteNonQuery()
                ElseIf objDET.IsEdited Then
                    ' Replaces the original type and code with the new pair on the row matched by
                    ' DR_SLNO and the original pair.
                    SqlString = "UPDATE " & "ERXPREAUTHDIAGNOSIS" & " SET DIA_TYPE=?, DIA_CODE=? "
                    SqlString = SqlString & " WHERE DR_SLNO = ? and   DIA_TYPE = ? and  DIA_CODE = ?  "
                    cmd.CommandText = SqlString
                    cmd.Parameters.Clear()
                    AddTextParameter(cmd, Trim(objDET.DIA_TYPE))
                    AddTextParameter(cmd, Trim(objDET.DIA_CODE))
                    AddTextParameter(cmd, Trim(objDET.drslno))
                    AddTextParameter(cmd, Trim(objDET.ORG_DIA_TYPE))
                    AddTextParameter(cmd, Trim(objDET.ORG_DIA_CODE))
                    cmd.ExecuteNonQuery()
                End If
            Next
            ' Commit the transaction.
            trSavePrescriptionDetails.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            ' Rollback the transaction.
            If trSavePrescriptionDetails IsNot Nothing Then
                If trSavePrescriptionDetails IsNot Nothing Then trSavePrescriptionDetails.Rollback()
            End If
            clsAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists positive-quantity batches in one outlet whose expiry falls on or before today plus the
    ''' given days, only for categories that require batches. Each row carries the supplier name and
    ''' stock value, and rows are sorted by supplier.
    ''' </summary>
    Public Function GetExpiryMedicine(ByVal days As String, ByVal oucode As String) As DataTable
        Dim clsAppSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim con As New OleDbConnection()
        Dim sqlstring As String = ""
        Dim dt As New DataTable()
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            Dim datfin As DateTime
            ' days is converted implicitly to a number, so non-numeric text throws and the method
            ' returns Nothing. The date-string round trip drops the time of day; for example, days
            ' "30" on 1 March gives a cutoff of 31 March at midnight, and negative days give an
            ' earlier cutoff.
            datfin = CDate(DateTime.Now.AddDays(days).ToShortDateString)

            sqlstring = " SELECT PHAMEDSTOCK.ITC_BATCHNO,    "
            sqlstring = sqlstring & "         PHAMEDSTOCK.ITD_EXPDATE,    "
            sqlstring = sqlstring & "         PHAMEDSTOCK.ITN_QTY,    "
            sqlstring = sqlstring & "         PHAMEDSTOCK.ITN_PRATE,    "
            ' Purchase type code shown as a word; codes other than N, B and P give NULL.
            sqlstring = sqlstring & "          DECODE(PhaMEDSTOCK.ITC_PURTYPE,'N','No','B','Box','P','Pack') PurityType, "
            sqlstring = sqlstring & "         PHAMEDSTOCK.ITN_STRIP,    "
            sqlstring = sqlstring & "         PHAMEDSTOCK.ITN_PACK,    "
            sqlstring = sqlstring & "         MEDDESC.ITC_DESC,     "
            sqlstring = sqlstring & "         MEDCATEGORY.MCC_ALIAS, "
            ' qq is quantity times a per-unit purchase rate: the rate as is for type N, the rate
            ' over pack and strip for B, the rate over strip for P, and 0 for any other type. For
            ' example, quantity 20, type B, rate 600, pack 10 and strip 6 give 20 * 600 / 10 / 6 =
            ' 200. A null pack or strip counts as 1.
            sqlstring = sqlstring & "         phamedstock.itn_qty * DECODE(PhaMEDSTOCK.ITC_PURTYPE,'N', PHAMEDSTOCK.ITN_PRATE,'B',PHAMEDSTOCK.ITN_PRATE / NVL(PHAMEDSTOCK.ITN_PACK,1) / NVL(PHAMEDSTOCK.ITN_STRIP,1), 'P',PHAMEDSTOCK.ITN_PRATE /  NVL(PHAMEDSTOCK.ITN_STRIP,1),0 )qq,  "
            sqlstring = sqlstring & "         nvl(SUPPLIER.SUC_NAME,'NIL') SUC_NAME,sysdate sys_date    "
            sqlstring = sqlstring & "    FROM PHAMEDSTOCK,    "
            sqlstring = sqlstring & "         MEDDESC,    "
            sqlstring = sqlstring & "         MEDCATEGORY,supplier   "
            sqlstring = sqlstring & "   WHERE ( MEDDESC.IT_CODE = PHAMEDSTOCK.IT_CODE ) and   "
            sqlstring = sqlstring & "         ( MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE ) and   "
            ' The cutoff is written with invariant culture in the same day/month/year layout that
            ' to_date parses, so culture settings cannot swap day and month. Batches that have
            ' already expired also match, since there is no lower bound.
            sqlstring = sqlstring & "         ( ( PHAMEDSTOCK.ITD_EXPDATE <= to_date('" & datfin.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' ) ) AND   "
            sqlstring = sqlstring & "         ( PHAMEDSTOCK.OU_CODE =  ? ) AND   "
            AddTextParameter(cmd, oucode)
            sqlstring = sqlstring & "         ( MEDCATEGORY.MCC_BATCHRQD = 'Y' ) AND "
            ' The outer join keeps batches with no supplier row; their SUC_NAME shows as 'NIL'.
            sqlstring = sqlstring & "         phamedstock.su_code=supplier.su_code(+) and "
            sqlstring = sqlstring & "            ( PHAMEDSTOCK.ITN_QTY > 0))     "
            ' Sorts by the NVL'd supplier name, so 'NIL' rows sort alphabetically among real
            ' names.
            sqlstring = sqlstring & "order by SUC_NAME ASC    "

            cmd.CommandText = sqlstring
            Using r As OleDbDataReader = cmd.ExecuteReader
                dt.Load(r)
            End Using
            Return dt
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active outlets, optionally narrowed by a raw SQL condition joined with AND. Nothing
    ''' compares equal to an empty string in Visual Basic, so either one leaves only the status
    ''' filter.
    ''' </summary>
    Public Function GetOutletDetails(ByVal sstring As String) As DataTable
        Dim clsAppSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim con As New OleDbConnection()
        Dim sqlstring As String = ""
        Dim dt As New DataTable()
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sqlstring = "SELECT  OUTLET.OUC_DESC,OUTLET.OU_CODE,OUTLET.OUC_ALIAS,OUTLET.OUC_STATUS,OUTLET.OUC_STOCK   FROM OUTLET WHERE ( OUTLET.OUC_STATUS = 'Y' )  "
            If sstring <> "" Then
                sqlstring = sqlstring & " and " & sstring
            End If
            ' The caller's condition is followed directly by ORDER BY with no separating space, so
            ' it should end with a space, a closing quote or a parenthesis.
            sqlstring = sqlstring & "ORDER BY OUTLET.OUC_DESC ASC"
            cmd.CommandText = sqlstring
            Using r As OleDbDataReader = cmd.ExecuteReader
                dt.Load(r)
            End Using
            Return dt
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the IMC_SLNO of the DEPTRETDETL row whose DRC_SLNO equals the argument; the
    ''' parameter is reused to hold the result.
    ''' </summary>
    Public Function GetSlno(ByVal ImcSlNo As String) As String
        Dim clsAppSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim con As New OleDbConnection()
        Dim sqlstring As String = ""
        Dim dt As New DataTable()
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sqlstring = "SELECT IMC_SLNO FROM DEPTRETDETL  WHERE DRC_SLNO=?"
            AddTextParameter(cmd, ImcSlNo)
            cmd.CommandText = sqlstring
            ' ExecuteScalar gives the first column of the first row, or Nothing when no row
            ' matches, and that Nothing is returned as is. A NULL column value fails conversion to
            ' String, lands in the Catch and also yields Nothing.
            ImcSlNo = cmd.ExecuteScalar
            Return ImcSlNo
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

End Class
