' Saves an emergency-room medication list inside one OleDb transaction. It finds or creates a drug
' request master row for the visit, then rewrites the pending ERMEDICINE rows for the consultation
' key. Next it merges entries by item code and inserts or updates one request detail row per item,
' then deletes detail rows for items no longer listed. Every statement reuses one command bound to
' the transaction, and its positional ? markers are filled by AddParameter calls, so call order
' must match marker order.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class PrescriptionDAL
    ''' <summary>
    ''' Table-name prefix read from AppSettings at the start of each save and placed directly in
    ''' front of ERMEDICINE in the delete and insert statements.
    ''' </summary>
    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Returns True once every statement has run and the transaction is committed; any failure is
    ''' rethrown instead, so False is never returned. OpnKey selects the ERMEDICINE rows to rewrite,
    ''' and the year of VisitDate is passed to the serial generator, so leaving VisitDate at its
    ''' default gives year 0001.
    ''' </summary>
    Public Function SaveERMedication(ByVal _ERMedList As List(Of ERMedicationDto), Optional ByVal OpnKey As String = "", Optional ByVal VisitDate As DateTime = Nothing) As Boolean

        Dim myCmd As New OleDbCommand
        Dim ConSettings As AppSettings = New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection
        Dim optrans As OleDbTransaction
        Dim dtOPConsult As DataTable
        Dim oDTO As New OpConsultDto
        Dim oDAl As New OpConsultDAL
        Dim sQry As String
        Dim Ipcmd As New OleDbCommand
        Dim ItemCode As String = ""
        Dim DrSlno As String
        Dim ERDrSlno As String = ""
        Dim nItemSlno As Integer = 1
        Dim UpdateItemList As String = ""

        Try
            ' The prefix must be loaded before any ERMEDICINE statement text is built further
            ' down.
            sClinicalUser = ConSettings.GetClinicalUser()
            cn.ConnectionString = ConSettings.GetConnectionString
            cn.Open()
            myCmd.Connection = cn

            ' Every statement below runs on this one transaction, so the master row, medicine rows
            ' and detail rows are committed or rolled back together.
            optrans = cn.BeginTransaction()
            myCmd.Transaction = optrans

            sQry = ""

            If _ERMedList IsNot Nothing Then

                If _ERMedList.Count > 0 Then
                    For Each dto As ERMedicationDto In _ERMedList
                        Dim sDoSettings As DoctorSettingsDto = New DoctorSettingsDto
                        Dim sDoModSettings As New SettingsDAL()
                        ' Each entry's doctor settings supply the pharmacy code used to match or
                        ' create the master row.
                        sDoSettings = sDoModSettings.GetDoctorSettings(dto.Docode)
                        Dim Phcode As String = sDoSettings.ERPharmacy

                        Dim dtDoMod As New DataTable
                        ' Looks for an existing ER request master for this patient, doctor, visit,
                        ' session hospital code and pharmacy; its DR_SLNO is used for every detail
                        ' row.
                        Dim strsql As Object = "SELECT DR_SLNO FROM PATDRGREQMST WHERE PT_NO=? and DO_CODE=? " &
                                " AND VSC_SLNO =? and DRC_MHCODE=? " &
                                " and PH_CODE=? and DRC_MODULE='ER'"

                        myCmd.CommandText = strsql
                        myCmd.Parameters.Clear()
                        AddParameter(myCmd, dto.PatientNo)
                        AddParameter(myCmd, dto.Docode)
                        AddParameter(myCmd, dto.VisitSlNo)
                        AddParameter(myCmd, HttpContext.Current.Session("hoCode"))
                        AddParameter(myCmd, Phcode)
                        Using reader As OleDbDataReader = myCmd.ExecuteReader()
                            dtDoMod.Load(reader)
                        End Using

                        ' No matching master exists, so a new serial number is generated and a
                        ' master row is inserted.
                        If dtDoMod.Rows.Count() = 0 Then

                            ' The four-digit visit year is written into the SQL text, and the
                            ' hospital code is bound as a parameter.
                            sQry = " Select  gen_med_req_slno(" & VisitDate.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",?) from dual "

                            myCmd.CommandText = sQry
                            myCmd.Parameters.Clear()
                            AddParameter(myCmd, HttpContext.Current.Session("hoCode"))
                            DrSlno = myCmd.ExecuteScalar() & ""
                            ' An empty result falls back to the current year followed by 000001,
                            ' for example a year of 2025 gives 2025000001.
                            If DrSlno = "" Then
                                DrSlno = Date.Today.Year & "" & "000001"
                            End If
                            ' The priority literal is "High".Substring(0, 1), which is the single
                            ' character H; the review date is NULL and the module is fixed to ER.
                            sQry = " insert into PATDRGREQMST( DR_SLNO," &
                                "PT_NO,VSC_SLNO, DRD_DATE, PH_CODE, DO_CODE, " &
                                " OU_CODE, " &
                                "  US_CODE, DRC_PRIORITY,DRC_MHCODE," &
                                "DRD_REVIEWDT,DRC_MODULE " &
                                ") " &
                                "  values( " &
                                "  ?," &
                                "  ?," &
                                " ?," &
                                "to_date(?,'dd/MM/yyyy hh24:mi:ss')," &
                                "  ?," &
                                "  ?," &
                                "  (select OU_CODE from pharmacy where PH_CODE=?)," &
                                "  ?," &
                                "  '" & "High".Substring(0, 1) & "',?," &
                                " NULL, " &
                                " 'ER' " &
                                ")"

                            myCmd.CommandText = sQry
                            myCmd.Parameters.Clear()
                            AddParameter(myCmd, DrSlno)
                            AddParameter(myCmd, dto.PatientNo)
                            AddParameter(myCmd, dto.VisitSlNo)
                            ' Builds the visit day plus the current clock time, for example
                            ' 05/03/2024 14:07:09, to match the dd/MM/yyyy hh24:mi:ss mask in the
                            ' statement.
                            AddParameter(myCmd, VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss"))
                            AddParameter(myCmd, Phcode)
                            AddParameter(myCmd, dto.Docode)
                            AddParameter(myCmd, Phcode)
                            AddParameter(myCmd, dto.USCode)
                            AddParameter(myCmd, HttpContext.Current.Session("hoCode"))
                            myCmd.ExecuteNonQuery()
                            ' Only the first list entry is used to find or create the master,
                            ' because both branches leave the loop after it.
                            Exit For
                        Else
                            ' Reuses the existing master's serial for the detail insert, update
                            ' and delete steps below.
                            DrSlno = dtDoMod.Rows(0)("DR_SLNO")
                            Exit For
                        End If
                    Next
                End If
            End If

            sQry = ""
            ' Removes only the rows for this consultation key that have not been given yet; rows
            ' already given stay in place.
            sQry = sQry & " DELETE from " & sClinicalUser & "ERMEDICINE where OPN_KEY=? and GIVENBY IS NULL  "
            myCmd.CommandText = sQry
            myCmd.Parameters.Clear()
            AddParameter(myCmd, OpnKey)
            myCmd.ExecuteNonQuery()

            For Each obj As ERMedicationDto In _ERMedList
                If obj.Removed = False Then
                    ' Only entries with a blank GivenBY are re-inserted, which mirrors the delete
                    ' above, so a given row is never duplicated.
                    If obj.GivenBY.Trim.Length = 0 Then
                        sQry = ""
                        ' CHECKEDBY, GIVENBY and GIVENTIME are written as empty string literals;
                        ' the ORDERBY marker is filled with the doctor code again.
                        sQry = sQry & " insert into " & sClinicalUser & "ERMEDICINE " &
                                                 "(OPN_KEY,VSN_ORDER,VSC_SLNO,PT_NO," &
                                                 "DO_CODE,IT_CODE,VSC_MEDICINE," &
                                                 "BRAND_NAME,VSN_QTY,MR_CODE,CM_CODE," &
                                                 "REMARKS,ORDERBY,CHECKEDBY,GIVENBY,GIVENTIME,US_CODE,EMD_DATE,EMD_TIME,MH_CODE,UN_CODE) values ( " &
                                                "? , " &
                                                "? , " &
                                                "? , " &
                                                "? , " &
                                                "? , " &
                                                "? , " &
                                                "? , " &
                                                "? , " &
                                                "? , " &
                                                "? , " &
                                                "? , " &
                                                "? , " &
                                                "? , " &
                                                "'" & "" & "' , " &
                                                "'" & "" & "' , " &
                                                "'" & "" & "',  " &
                                                "?,  " &
                                                " to_date(?,'dd/MM/yyyy') , " &
                                                " to_date(?,'hh24:mi:ss') , " &
                                                "?, " &
                                                "? " &
                                                          ")"

                        myCmd.CommandText = sQry
                        myCmd.Parameters.Clear()
                        AddParameter(myCmd, obj.OpnKey)
                        AddParameter(myCmd, obj.SlNo)
                        AddParameter(myCmd, obj.VisitSlNo)
                        AddParameter(myCmd, obj.PatientNo)
                        AddParameter(myCmd, obj.Docode)
                        AddParameter(myCmd, obj.ItemCode)
                        AddParameter(myCmd, obj.GenericName)
                        AddParameter(myCmd, obj.MedicineName)
                        AddParameter(myCmd, obj.Dosage)
                        AddParameter(myCmd, obj.RouteCode)
                        AddParameter(myCmd, obj.GenericCode)
                        AddParameter(myCmd, obj.Remarks)
                        AddParameter(myCmd, obj.Docode)
                        AddParameter(myCmd, obj.USCode)
                        ' Date and time are formatted separately with the invariant culture to
                        ' match the dd/MM/yyyy and hh24:mi:ss masks.
                        AddParameter(myCmd, obj.OrderDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                        AddParameter(myCmd, obj.OrderTime.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                        AddParameter(myCmd, HttpContext.Current.Session("HoCode"))
                        AddParameter(myCmd, obj.UOM)
                        myCmd.ExecuteNonQuery()
                    End If
                    ' Every non-removed item, given or not, joins a list shaped like A','B. The
                    ' final delete wraps it as ('A','B') and keeps those items' detail rows.
                    If UpdateItemList <> "" Then
                        UpdateItemList = UpdateItemList & "','"
                    End If
                    ' Doubling any single quote keeps the item code inside its SQL string literal.
                    UpdateItemList = UpdateItemList & obj.ItemCode.Replace("'", "''")
                End If
            Next

            Dim sortedList = New List(Of ERMedicationDto)
            Dim myList1 = New List(Of ERMedicationDto)
            myList1 = _ERMedList

            For Each Dto In myList1
                ' Skips removed entries, entries with no item code, and item codes already merged
                ' into sortedList, so each item code appears there once.
                If Dto.Removed OrElse Dto.ItemCode = "" OrElse sortedList.Any(Function(s) s.ItemCode = Dto.ItemCode) Then
                    Continue For
                End If
                Dim myList As New List(Of ERMedicationDto)
                myList = myList1.Where(Function(a) a.Removed = False AndAlso a.ItemCode = Dto.ItemCode) _
                    .OrderBy(Function(x) x.ItemCode) _
                    .Select(Function(a) _
                                a) _
                    .ToList()
                Dim myListDto = New ERMedicationDto
                Dim sComp As Integer = 0
                ' The first matching entry becomes the merged entry, and the dosage of each later
                ' match is added to it. For example, dosages "2" and "3" give 5; Val treats
                ' non-numeric text as 0.
                For Each dto1 In myList
                    If sComp = 0 Then
                        myListDto = dto1
                    Else
                        If dto1.Removed = False Then
                            myListDto.Dosage = Val(myListDto.Dosage) + Val(dto1.Dosage)
                        End If
                    End If
                    sComp = 1
                Next
                If myListDto.ItemCode <> "" Then
                    sortedList.Add(myListDto)
                End If
                ' The source list is narrowed to non-removed entries sorted by item code; the For
                ' Each keeps enumerating the list it started with.
                myList1 = myList1.Where(Function(a) a.Removed = False) _
                    .OrderBy(Function(x) x.ItemCode) _
                    .Select(Function(a) _
                                a) _
                    .ToList()
            Next

            For Each dto As ERMedicationDto In sortedList
                Dim drDrMedInfo As DataTable = New DataTable
                ' Checks whether an ER detail row for this item already exists under any master
                ' for the same visit, patient and doctor.
                sQry = " Select PATDRGREQDET.DR_SLNO from PATDRGREQMST,PATDRGREQDET where PATDRGREQMST.DR_SLNO=PATDRGREQDET.DR_SLNO AND "
                sQry = sQry & "  IT_CODE =? and  VSC_SLNO =? and   "
                sQry = sQry & " PT_NO=? and do_code=? and PATDRGREQDET.DRC_MODULE='ER'"

                myCmd.CommandText = sQry
                myCmd.Parameters.Clear()
                AddParameter(myCmd, dto.ItemCode)
                AddParameter(myCmd, dto.VisitSlNo)
                AddParameter(myCmd, dto.PatientNo)
                AddParameter(myCmd, dto.Docode)

                Using reader = myCmd.ExecuteReader()
                    drDrMedInfo.Load(reader)
                End Using

                ' No detail row exists, so the unit code and rate are read from MEDDESC and a new
                ' detail row is inserted under DrSlno.
                If drDrMedInfo.Rows.Count = 0 Then
                    Dim drMdUnCode As New DataTable
                    Dim sUnit As String = "SELECT B.UN_CODE UN_CODE,"
                    ' The rate is ITN_UNITMRP when set. Otherwise type N uses ITN_MRP, type B
                    ' divides it by strip and pack, and any other type divides by strip only,
                    ' rounded to 4 places. A null or zero strip counts as 1 and a null pack counts
                    ' as 1. For example, MRP 120, strip 10 and pack 2 give 6 for type B and 12
                    ' otherwise.
                    sUnit = sUnit & "   NVL(B.ITN_UNITMRP,DECODE (B.itc_mrptype,'N', NVL (B.ITN_MRP, 0),'B', round(  NVL (B.ITN_MRP, 0)/ DECODE (NVL (B.itn_strip, 0), 0, 1, B.itn_strip) / NVL (B.itn_pack, 1),4),round( NVL (B.ITN_MRP, 0)/ DECODE (NVL (B.itn_strip, 0), 0, 1, B.itn_strip),4))) MRP "
                    sUnit = sUnit & "  FROM MEDDESC B WHERE IT_CODE=?"

                    myCmd.CommandText = sUnit
                    myCmd.Parameters.Clear()
                    AddParameter(myCmd, dto.ItemCode)
                    Using reader = myCmd.ExecuteReader()
                        drMdUnCode.Load(reader)
                    End Using

                    myCmd.Parameters.Clear()
                    ' Parameters are added while the text is being built, so the optional rate and
                    ' unit markers appear only when MEDDESC returned a row; otherwise literals 0
                    ' and '' take their place.
                    sQry = " insert into  PATDRGREQDET(DR_SLNO,DRN_ORDER, IT_CODE,CM_CODE," &
                                                        " DRN_QTY, ITN_RATE, DOSAGE, REMARKS, DAYS, " &
                                                        " PERIOD_TYPE, VSC_STRENGTH, UN_CODE,MR_CODE,DDC_MHCODE,DRC_MODULE,US_CODE,DRD_ENTDATE ) " &
                                                        " values( " &
                                                        " ?," &
                                                        " ?," &
                                                        " ?," &
                                                        " ?," &
                                                        " ?,"
                    AddParameter(myCmd, DrSlno)
                    AddParameter(myCmd, dto.SlNo)
                    AddParameter(myCmd, dto.ItemCode)
                    AddParameter(myCmd, dto.GenericCode)
                    ' DRN_QTY receives the merged dosage, not a count of entries.
                    AddParameter(myCmd, dto.Dosage)
                    If drMdUnCode.Rows.Count > 0 Then
                        sQry = sQry & " ?,"
                        AddParameter(myCmd, drMdUnCode.Rows(0)("MRP"))
                    Else
                        sQry = sQry & " 0,"
                    End If

                    ' These fill DOSAGE with '', REMARKS with a marker, DAYS with 1, PERIOD_TYPE
                    ' with 'D' and VSC_STRENGTH with ''.
                    sQry = sQry & " ''," &
                                    " ?," &
                                    " 1," &
                                    " 'D'," &
                                    " '',"
                    AddParameter(myCmd, dto.Remarks)
                    If drMdUnCode.Rows.Count > 0 Then
                        sQry = sQry & " ?,"
                        AddParameter(myCmd, drMdUnCode.Rows(0)("UN_CODE"))
                    Else
                        sQry = sQry & " '',"
                    End If


                    ' MR_CODE is '', followed by the session hospital code, module ER, the session
                    ' user code and the database time as entry date.
                    sQry = sQry & " '',?," &
                                    " 'ER'," &
                                    " ?," &
                                    " sysdate" &
                                    " )"
                    AddParameter(myCmd, HttpContext.Current.Session("hoCode"))
                    AddParameter(myCmd, HttpContext.Current.Session("UserCode"))

                    myCmd.CommandText = sQry
                    myCmd.ExecuteNonQuery()
                Else
                    Dim drMdUnCode As New DataTable
                    Dim sUnit As String = "SELECT B.UN_CODE UN_CODE,"
                    sUnit = sUnit & "   NVL(B.ITN_UNITMRP,DECODE (B.itc_mrptype,'N', NVL (B.ITN_MRP, 0),'B', round(  NVL (B.ITN_MRP, 0)/ DECODE (NVL (B.itn_strip, 0), 0, 1, B.itn_strip) / NVL (B.itn_pack, 1),4),round( NVL (B.ITN_MRP, 0)/ DECODE (NVL (B.itn_strip, 0), 0, 1, B.itn_strip),4))) MRP "
                    sUnit = sUnit & "  FROM MEDDESC B WHERE IT_CODE=?"

                    myCmd.CommandText = sUnit
                    myCmd.Parameters.Clear()
                    AddParameter(myCmd, dto.ItemCode)
                    Using reader = myCmd.ExecuteReader()
                        drMdUnCode.Load(reader)
                    End Using

                    myCmd.Parameters.Clear()
                    ' An existing detail row is rewritten with the same rate and unit lookup; each
                    ' marker is added in the same order as its parameter.
                    sQry = " UPDATE  PATDRGREQDET "
                    sQry = sQry & " SET "
                    sQry = sQry & " DR_SLNO = ? , "
                    AddParameter(myCmd, DrSlno)
                    sQry = sQry & " DRN_ORDER = ?,"
                    AddParameter(myCmd, dto.SlNo)
                    sQry = sQry & " IT_CODE = ?,"
                    AddParameter(myCmd, dto.ItemCode)
                    sQry = sQry & " CM_CODE = ?,"
                    AddParameter(myCmd, dto.GenericCode)
                    sQry = sQry & " DRN_QTY =  ?,"
                    AddParameter(myCmd, dto.Dosage)
                    If drMdUnCode.Rows.Count > 0 Then
                        sQry = sQry & " ITN_RATE = ?,"
                        AddParameter(myCmd, drMdUnCode.Rows(0)("MRP"))
                    Else
                        sQry = sQry & " ITN_RATE =0,"
                    End If

                    sQry = sQry & "REMARKS = ?,"
                    AddParameter(myCmd, dto.Remarks)

                    If drMdUnCode.Rows.Count > 0 Then
                        sQry = sQry & " UN_CODE =  ?,"
                        AddParameter(myCmd, drMdUnCode.Rows(0)("UN_CODE"))
                    Else
                        sQry = sQry & " UN_CODE = '',"
                    End If
                    sQry = sQry & "DDC_MHCODE = ? "
                    AddParameter(myCmd, HttpContext.Current.Session("hoCode"))
                    ' The row is located by the master serial and the entry's ItemSlno, while
                    ' DRN_ORDER is set from SlNo.
                    sQry = sQry & "WHERE  DR_SLNO      = ? AND DRC_MODULE='ER' AND  " _
                        & "DRN_ORDER    = ?"
                    AddParameter(myCmd, DrSlno)
                    AddParameter(myCmd, dto.ItemSlno)

                    myCmd.CommandText = sQry
                    myCmd.ExecuteNonQuery()
                End If
                nItemSlno = nItemSlno + 1
            Next
            For Each EmrMed As ERMedicationDto In _ERMedList
                ' Removes ER detail rows for this visit, patient and doctor whose items are not in
                ' the kept list. When the list is empty, the IT_CODE filter is left out and all
                ' those detail rows are deleted.
                sQry = " delete from PATDRGREQDET where  DR_SLNO in (Select DR_SLNO from PATDRGREQMST where VSC_SLNO =? and   "
                sQry = sQry & " PT_NO=? and Do_Code=? and DRC_MODULE='ER') "
                If UpdateItemList <> "" Then
                    sQry = sQry & " and IT_CODE not in ('" & UpdateItemList & "')"
                End If

                myCmd.CommandText = sQry
                myCmd.Parameters.Clear()
                AddParameter(myCmd, EmrMed.VisitSlNo)
                AddParameter(myCmd, EmrMed.PatientNo)
                AddParameter(myCmd, EmrMed.Docode)

                myCmd.ExecuteNonQuery()
                ' Only the first entry's visit, patient and doctor are used, so the delete runs
                ' once.
                Exit For
            Next

            ' Commit comes only after every insert, update and delete above has succeeded.
            optrans.Commit()
            cn.Close()
            Return True


        Catch ex As Exception

            ' Undoes every statement run so far, so a partial save leaves no rows behind.
            If optrans IsNot Nothing Then
                If optrans IsNot Nothing Then optrans.Rollback()
            End If
            If ex.Message.Contains("PR_PATDRGREQMAST") = True _
            Or ex.Message.Contains("PR_OPMEDICINE_APPROVAL") = True _
            Or ex.Message.Contains("PR_OPMEDICINEPRESC") = True Then

            End If
            ' Logs the class and method name, the message and the request URL before wrapping the
            ' error in a new exception for the caller.
            ConSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Prescription.", ex)

        Finally
            ' Runs on success and on failure, releasing the shared command and the connection.
            myCmd.Dispose()
            cn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Adds a positional OleDb parameter. Nothing is turned into DBNull.Value, so the column
    ''' receives SQL NULL.
    ''' </summary>
    Private Sub AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        If value Is Nothing Then
            cmd.Parameters.AddWithValue("?", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("?", value)
        End If
    End Sub

End Class
