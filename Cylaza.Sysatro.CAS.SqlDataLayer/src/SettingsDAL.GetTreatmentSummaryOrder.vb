' Returns the summary sections, with display and print flags, for one department and summary type,
' and stores a default list when the department has none for that type. One OLE DB connection and
' one reused command run each statement. A select loads the stored rows into a DataTable. For the
' two listed types, a max query then picks the next free SDN_SLNO, and either every default is
' seeded or only the absent sections are appended. Treatment summary and history each have their
' own hard-coded list, and other non-empty types get the loaded rows back as they are. Nothing is
' inserted without a department code.
Imports Cylaza.Sysatro.CAS.Core.Settings
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core.Project
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core.User
Imports Cylaza.Sysatro.CAS.Core.Auditing
Imports Cylaza.Sysatro.CAS.Core.Modules
Imports Cylaza.Sysatro.CAS.Core.TransactionList
Imports Cylaza.Sysatro.CAS.Core.Masters
Imports Cylaza.Sysatro.CAS.Core.Encounter
Imports Cylaza.Sysatro.CAS.Core.Medication
Imports Cylaza.Sysatro.CAS.Core.FavouritesPicklist


Imports System.Data.OleDb
Partial Public Class SettingsDAL

    

    ''' <summary>
    ''' sType picks the branch by exact match with "TREATMENT SUMMARY" or "HISTORY", and DpCode
    ''' scopes every select and insert. The returned DataTable is the one filled by the first
    ''' select, so its columns and column types come from that query, and rows seeded or merged in
    ''' memory are appended to it. The method reads and writes, so the first call for a department
    ''' that has no rows of a listed type changes the database as a side effect.
    ''' </summary>
    Public Function GetTreatmentSummaryOrder(ByVal sType As String, ByVal sFrom As String, ByVal DpCode As String) As DataTable
        ' Every object is created before the Try, so the Finally block can dispose the command and
        ' connection even when opening the connection fails.
        Dim objAppSettings As New AppSettings
        ' The connection is created without a connection string. The string is read and assigned
        ' inside the Try, so a failure while getting it is caught and logged like any other error
        ' instead of escaping before the Finally is set up.
        Dim clsObjectConnection As New OleDbConnection
        ' One command object serves the load, the max query and every insert. Its CommandText and
        ' Parameters are overwritten before each execution, so each statement runs with only its
        ' own text and its own single or double set of bound values.
        Dim objcommand As New OleDbCommand
        ' This table receives the loaded rows and, on first seeding, the default rows built in
        ' memory. On later calls the missing sections are imported into it. The Catch returns it
        ' too, so the caller gets whatever state it had reached before a failure. If the
        ' connection never opens, it has no columns at all.
        Dim dttempOrderDetails As New DataTable
        ' This table is used only in the two Else branches, as a staging table for sections the
        ' stored rows lack. Its rows are inserted one by one and then imported into
        ' dttempOrderDetails. It is never returned itself, so its string-typed columns do not
        ' reach the caller.
        Dim dtFinalTable As New DataTable
        ' The text is rebuilt from scratch for each statement. The insert loops assign it afresh
        ' at the top of every iteration, so the previous row's values never carry over into the
        ' next insert.
        Dim sQuery As String = ""
        ' Everything that touches the database or the tables sits inside this Try. Errors go to
        ' the Catch, which logs them and returns dttempOrderDetails in whatever state it has at
        ' that moment.
        Try

            ' The connection string comes from AppSettings on every call. The connection is opened
            ' once and shared by all the statements below.
            clsObjectConnection.ConnectionString = objAppSettings.GetConnectionString
            ' Opening can fail before any query runs. The Catch path then hands back a DataTable
            ' that has no columns yet, which callers must tolerate alongside the normal,
            ' column-bearing result.
            clsObjectConnection.Open()

            ' The connection is attached once here. Every later statement reuses it through
            ' objcommand, so they all run on this single open connection.
            objcommand.Connection = clsObjectConnection

            ' nvl supplies defaults for unset columns: a null display or print status reads as
            ' 'N', and a null order or weightage reads as 0. Callers can therefore test the
            ' statuses against "Y" without checking for DBNull.
            sQuery = "Select SDC_MENUNAME MenuName,EDN_TYPE,nvl(SDC_DISPSTATUS,'N') DispStatus,nvl(SDC_PRINTSTATUS,'N') PrintStatus,nvl(SDN_ORDER,0) SortOrder,"
            ' Columns without an alias, such as EDN_TYPE, SDN_SLNO and CMENU_UNIQUEID, keep the
            ' names the provider reports for them. The seeding and merge code writes SDN_SLNO and
            ' CMENU_UNIQUEID under exactly those names, and DataRow lookups by name ignore case.
            ' The weightage keeps its own name through the nvl alias.
            sQuery = sQuery & "SDN_SLNO,SDC_TransactionName TransactionName,CMENU_UNIQUEID,nvl(SDN_WEIGHTAGE,0) SDN_WEIGHTAGE  from SUMMARYDISPORDER where SDC_TYPE=? "
            ' Oracle treats an empty string as NULL, and "DP_CODE = NULL" is never true. An empty
            ' or Nothing DpCode therefore loads no rows at all, so the code below always takes the
            ' first-seeding path for it.
            sQuery = sQuery & " and DP_CODE=?"
            ' Ordering uses the raw SDN_ORDER, not the nvl alias. A row with no order sorts last
            ' under Oracle's ascending default, even though it is reported with SortOrder 0.
            sQuery = sQuery & " order by SDN_ORDER"
            ' The first statement is the load. CommandType stays at its default, so the text runs
            ' as plain SQL, with the two ? markers filled in order from the parameters added next.
            objcommand.CommandText = sQuery
            ' objcommand is reused for every statement in this method. Clearing the parameters
            ' before each use keeps an earlier statement's values from being bound to the next
            ' one.
            objcommand.Parameters.Clear()
            ' OLE DB binds parameters by position, not by name. The "@SDC_TYPE" and "@DP_CODE"
            ' names are ignored, so the order of the AddWithValue calls must match the order of
            ' the ? marks in the text. The If(..., "") turns a Nothing argument into an empty
            ' string, so it is never bound as a missing value.
            objcommand.Parameters.AddWithValue("@SDC_TYPE", If(sType, ""))
            objcommand.Parameters.AddWithValue("@DP_CODE", If(DpCode, ""))
            ' The reader must be closed before objcommand runs again on the same connection. OLE
            ' DB refuses a new command while a data reader is still open on that connection, which
            ' is why the Using block ends before the max query.
            Using objReader As OleDbDataReader = objcommand.ExecuteReader()
                ' Load builds the columns from the reader, using the aliases in the select:
                ' MenuName, DispStatus, PrintStatus, SortOrder, TransactionName, plus EDN_TYPE,
                ' SDN_SLNO, CMENU_UNIQUEID and SDN_WEIGHTAGE. Every default row below writes to
                ' these names, so renaming an alias breaks the seeding code.
                dttempOrderDetails.Load(objReader)
            End Using

            ' Each summary type has its own default list. Adding a new type means adding a branch
            ' here, or its departments are never seeded.
            If sType = "TREATMENT SUMMARY" Then
                ' nMax is a Double, filled from the Object that ExecuteScalar returns by implicit
                ' conversion. Whole values concatenate into SQL text without a decimal point, so
                ' 58 is written as 58 in the insert statements.
                Dim nMax As Double = 0
                ' The maximum is taken over the whole department, whatever the SDC_TYPE. Treatment
                ' summary and history rows therefore draw SDN_SLNO values from one shared sequence
                ' per department. If the highest stored SDN_SLNO is 57, nMax becomes 58. If the
                ' department has no rows, nvl gives 0 + 1 = 1.
                sQuery = "Select nvl(max(SDN_SLNO),0)+1 from SUMMARYDISPORDER "
                sQuery = sQuery & " where DP_CODE=?"
                ' objcommand now carries the max query. The loaded data is already in
                ' dttempOrderDetails and the reader is closed, so replacing the text and
                ' parameters loses nothing.
                objcommand.CommandText = sQuery
                ' This binds DP_CODE only. The max query has a single ? mark, so a leftover
                ' SDC_TYPE parameter would shift the binding.
                objcommand.Parameters.Clear()
                objcommand.Parameters.AddWithValue("@DP_CODE", If(DpCode, ""))
                ' Holds the first free SDN_SLNO for this department. The seed rows take it one
                ' after another, and the insert writes each value into the statement text.
                nMax = objcommand.ExecuteScalar()


                ' The first query filters by SDC_TYPE as well as department. No rows here means
                ' this department has nothing stored for the treatment summary, even if it has
                ' history rows. The full default list is then built and stored, instead of only
                ' the sections that are missing.
                If dttempOrderDetails.Rows.Count = 0 Then
                    ' drOrder is reused for all 42 default rows. NewRow gives a detached row with
                    ' the loaded schema, and the row joins the table only at Rows.Add. A column
                    ' name missing from that schema throws; the Catch then returns the rows added
                    ' so far, none of which have been stored yet, because the inserts come after
                    ' the whole list is built.
                    Dim drOrder As DataRow
                    ' Columns not assigned below, EDN_TYPE among them, stay DBNull in every seeded
                    ' row, both in the returned table and in what the insert sends.
                    drOrder = dttempOrderDetails.NewRow()
                    ' The first default takes nMax just as it came from the max query. That is 1
                    ' in a department with no rows of any type, or 58 if that department's history
                    ' rows already reach SDN_SLNO 57.
                    drOrder.Item("MenuName") = "Chief Complaints"
                    ' CMENU_UNIQUEID and TransactionName start as the menu name. The stored
                    ' CMENU_UNIQUEID then loses its spaces at insert time.
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    ' SortOrder sets the display and print position and is stored as SDN_ORDER.
                    ' SDN_SLNO is only a row number drawn from nMax.
                    drOrder.Item("SortOrder") = 1
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    ' Rows.Add appends, so the seeded rows sit in the returned table in the same
                    ' order as their SortOrder values. That is also the order the next load
                    ' returns them in once they are stored, because that select sorts by
                    ' SDN_ORDER.
                    dttempOrderDetails.Rows.Add(drOrder)
                    ' Each default advances nMax after it is added, so the SDN_SLNO values are
                    ' consecutive. Starting from 1, Chief Complaints has 1 and the next row takes
                    ' 2.
                    nMax = nMax + 1

                    ' History of Complaints is the second default, with position 2 and SDN_SLNO N
                    ' + 1, where N is the value the max query returned. In an empty department
                    ' that is 2. Its stored CMENU_UNIQUEID becomes HistoryofComplaints.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "History of Complaints"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 2
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Review of systems keeps its lowercase s in MenuName, and the Else branch
                    ' looks it up with the same spelling. It is stored with position 3 and
                    ' SDN_SLNO N + 2.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Review of systems"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 3
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Special Comments gets position 4 and SDN_SLNO N + 3. With N of 58 it is
                    ' stored as 61, with CMENU_UNIQUEID SpecialComments.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Special Comments"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 4
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Physical Examination gets position 5 and SDN_SLNO N + 4, so 5 in an empty
                    ' department.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Physical Examination"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 5
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1


                    ' Other Examination gets position 6 and SDN_SLNO N + 5. Each block repeats the
                    ' same eight assignments, so a new default section needs all of them, a
                    ' SortOrder of its own and an nMax increment after Rows.Add to keep the
                    ' numbering consecutive.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Other Examination"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 6
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Past Medical History gets position 7 and SDN_SLNO N + 6. Its stored
                    ' CMENU_UNIQUEID is PastMedicalHistory.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Past Medical History"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 7
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Past Surgical History gets position 8 and SDN_SLNO N + 7, for example 65
                    ' when N is 58.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Past Surgical History"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 8
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0

                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Social History gets position 9 and SDN_SLNO N + 8, so 9 in an empty
                    ' department.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Social History"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 9
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1


                    ' Family History gets position 10 and SDN_SLNO N + 9. It is a separate section
                    ' from Family Disease History further down. The Else branch checks each by its
                    ' full name, so neither stands in for the other.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Family History"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 10
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1


                    ' Reports and Notes gets position 11 and SDN_SLNO N + 10, so it is row 11 in
                    ' an empty department.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Reports and Notes"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 11
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Dynamic Pages gets position 12 and SDN_SLNO N + 11. Its stored
                    ' CMENU_UNIQUEID is DynamicPages.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Dynamic Pages"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 12
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Diagnosis gets position 13 here and SDN_SLNO N + 12. The history list also
                    ' has a Diagnosis row, but under SDC_TYPE HISTORY. The Else checks look only
                    ' at rows loaded for the current type, so the two never satisfy each other.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Diagnosis"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 13
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"

                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Allergies gets position 14 and SDN_SLNO N + 13, for example 71 when N is 58.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Allergies"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 14
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Treatment gets position 15 and SDN_SLNO N + 14. The Else branch's filter is
                    ' an equality on the whole name, so only a row named Treatment counts as
                    ' present, not one whose name merely contains the word.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Treatment"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 15
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Prescription gets position 16 and SDN_SLNO N + 15. A history Prescription
                    ' row is kept apart by SDC_TYPE, the same way as Diagnosis.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Prescription"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 16
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"

                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Immunization gets position 17 and SDN_SLNO N + 16, which is 17 in an empty
                    ' department.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Immunization"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 17
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Paediatric Information gets position 18 and SDN_SLNO N + 17. The Else branch
                    ' uses this same spelling, so a seeded department finds the stored row and
                    ' skips it.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Paediatric Information"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 18
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Reference Request gets position 19 and SDN_SLNO N + 18. Its stored
                    ' CMENU_UNIQUEID is ReferenceRequest.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Reference Request"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 19
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Investigation gets position 20 and SDN_SLNO N + 19, for example 77 when N is
                    ' 58.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Investigation"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 20
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Radiology Order gets position 21 and SDN_SLNO N + 20. Its stored
                    ' CMENU_UNIQUEID is RadiologyOrder.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Radiology Order"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 21
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Vitals gets position 22 and SDN_SLNO N + 21. For single-word names like this
                    ' one, the space removal at insert time leaves CMENU_UNIQUEID unchanged.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Vitals"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 22
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Emergency Medicine gets position 23 and SDN_SLNO N + 22. It is stored as
                    ' EmergencyMedicine in CMENU_UNIQUEID.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Emergency Medicine"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 23
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Medication History gets position 24 and SDN_SLNO N + 23, so 24 in an empty
                    ' department.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Medication History"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 24
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Tele Advice gets position 25 and SDN_SLNO N + 24. Its stored CMENU_UNIQUEID
                    ' is TeleAdvice.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Tele Advice"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 25
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Observation Notes gets position 26 and SDN_SLNO N + 25, for example 83 when
                    ' N is 58.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Observation Notes"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 26
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Dialysis Request gets position 27 and SDN_SLNO N + 26.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Dialysis Request"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 27
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Pain Score gets position 28 and SDN_SLNO N + 27. Its stored CMENU_UNIQUEID
                    ' is PainScore.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Pain Score"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 28
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' HTML Dynamic Form Count gets position 29 and SDN_SLNO N + 28. Its
                    ' PrintStatus of N is stored as the literal 'N', which is also what the load's
                    ' nvl default would report for a null.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "HTML Dynamic Form Count"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 29
                    drOrder.Item("DispStatus") = "Y"
                    ' "HTML Dynamic Form Count" and "Patient Files" are shown by default but not
                    ' printed. Every other default section is both shown and printed.
                    drOrder.Item("PrintStatus") = "N"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1
                    ' Patient Files gets position 30 and SDN_SLNO N + 29. It is the second default
                    ' stored with PrintStatus N.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Patient Files"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 30
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "N"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Clinical Problem gets position 31 and SDN_SLNO N + 30. The history list has
                    ' its own Clinical Problem row at position 5, stored under the other type.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Clinical Problem"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 31
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Past and Personal History gets position 32 and SDN_SLNO N + 31. Its stored
                    ' CMENU_UNIQUEID is PastandPersonalHistory.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Past and Personal History"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 32
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Eye Examination gets position 33 and SDN_SLNO N + 32, so 33 in an empty
                    ' department.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Eye Examination"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 33
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Family Disease History gets position 34 and SDN_SLNO N + 33, for example 91
                    ' when N is 58.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Family Disease History"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 34
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Surgery Request gets position 35 and SDN_SLNO N + 34. Its stored
                    ' CMENU_UNIQUEID is SurgeryRequest.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Surgery Request"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 35
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Physio Request gets position 36 and SDN_SLNO N + 35. The history list uses
                    ' the same name at its own position 11, kept apart by SDC_TYPE.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Physio Request"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 36
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Physiotherapy Result gets position 37 and SDN_SLNO N + 36.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Physiotherapy Result"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 37
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Operation Notes, plural, gets position 38 and SDN_SLNO N + 37. The history
                    ' list spells its section Operation Note, and each branch checks only its own
                    ' spelling.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Operation Notes"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 38
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Graphical Assessment gets position 39 and SDN_SLNO N + 38.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Graphical Assessment"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 39
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Migrated Data gets position 40 and SDN_SLNO N + 39, so 40 in an empty
                    ' department.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Migrated Data"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 40
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1
                    ' Review On gets position 41 and SDN_SLNO N + 40. The history list carries a
                    ' section with the same name under its own type.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Review On"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 41
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"

                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Infertility takes SDN_SLNO N + 41, the highest value in this list. With N of
                    ' 1 that is 42.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Infertility"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 43
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    ' This is the last default row, so nMax is not advanced. The 42 treatment
                    ' summary rows span nMax to nMax + 41; in an empty department that is SDN_SLNO
                    ' 1 to 42.
                    dttempOrderDetails.Rows.Add(drOrder)


                    ' With an empty or Nothing DpCode, nothing is stored and the 42 default rows
                    ' are returned from memory only. Because the first query matches no rows for
                    ' an empty code, every such call rebuilds the same defaults.
                    If Not DpCode = "" Then
                        ' At this point the table holds only the seeded rows, because it was empty
                        ' after the load. Every row is inserted as a new stored row.
                        For Each dr As DataRow In dttempOrderDetails.Rows
                            ' The column list names neither SDN_WEIGHTAGE nor EDN_TYPE, so stored
                            ' seeded rows carry no value in those columns unless the table
                            ' supplies a default. A later load reads the weightage through nvl as
                            ' 0, which matches the 0 set in memory. SDD_EDTDATE takes the database
                            ' server's sysdate, not the client clock.
                            sQuery = "Insert into SUMMARYDISPORDER(SDN_SLNO, SDC_MENUNAME, CMODULE, SDC_TYPE, SDN_ORDER, SDD_EDTDATE, SDC_DISPSTATUS, SDC_PRINTSTATUS,SDC_TransactionName,"
                            sQuery = sQuery & "DP_CODE,CMENU_UNIQUEID) values("
                            ' Menu names and statuses are written into the SQL text between single
                            ' quotes. Any name added to these default lists must not contain an
                            ' apostrophe, or the statement breaks. Only DP_CODE travels as a bound
                            ' parameter.
                            sQuery = sQuery & "" & dr.Item("SDN_SLNO") & ",'" & dr.Item("MenuName") & "','WE','TREATMENT SUMMARY'," & dr.Item("SortOrder") & ",sysdate,'" & dr.Item("DispStatus") & "',"
                            ' CMENU_UNIQUEID is stored with its spaces removed: "Chief Complaints"
                            ' is written as "ChiefComplaints". The row in the returned table keeps
                            ' the spaced form. The menu name is also written as
                            ' SDC_TransactionName, which matches the TransactionName set on the
                            ' row.
                            sQuery = sQuery & "'" & dr.Item("PrintStatus") & "','" & dr.Item("MenuName") & "',?,'" & (dr.Item("CMENU_UNIQUEID")).ToString.Replace(" ", "") & "')"
                            ' The command text changes on each pass, so every seeded row goes to
                            ' the provider as a separate statement. That is 42 executions for the
                            ' treatment list before the template copy runs.
                            objcommand.CommandText = sQuery
                            ' Clearing here drops the DP_CODE bound on the previous pass. That
                            ' leaves exactly one parameter for the single ? in this insert.
                            objcommand.Parameters.Clear()
                            ' The department code is the only value bound as a parameter. It is
                            ' always the non-empty DpCode, because this block runs only after the
                            ' empty check above.
                            objcommand.Parameters.AddWithValue("@DP_CODE", DpCode)
                            ' No transaction is opened, so each insert stands on its own. If one
                            ' fails partway, the earlier rows stay stored, and the next call finds
                            ' them and takes the Else path, which adds only the sections still
                            ' missing.
                            objcommand.ExecuteNonQuery()
                        Next
                        ' This copies into the new department every row of the template department
                        ' 'X' that has an EDN_TYPE, with DpCode substituted for DP_CODE. Each
                        ' copied row keeps the template's SDN_SLNO, SDN_ORDER, type and edit date.
                        ' The select does not filter on SDC_TYPE, so the template rows of every
                        ' type come across. These rows are not in the returned table and first
                        ' appear on the next call.
                        sQuery = "Insert into SUMMARYDISPORDER(SDN_SLNO, SDC_MENUNAME, CMODULE, SDC_TYPE, SDN_ORDER, SDD_EDTDATE, SDC_DISPSTATUS, SDC_PRINTSTATUS,SDC_TransactionName,"
                        ' EDN_TYPE is not among the inserted columns, so the copies take no
                        ' EDN_TYPE value from the template rows they come from.
                        sQuery = sQuery & "DP_CODE,CMENU_UNIQUEID) (select SDN_SLNO, SDC_MENUNAME, CMODULE, SDC_TYPE, SDN_ORDER, SDD_EDTDATE, SDC_DISPSTATUS, SDC_PRINTSTATUS,SDC_TransactionName,"
                        ' trim() lets a template code stored with padding still match 'X'. The
                        ' default rows inserted just above leave EDN_TYPE unset, so this filter
                        ' does not pick them up.
                        sQuery = sQuery & "?,CMENU_UNIQUEID from SUMMARYDISPORDER where trim(DP_CODE)='X' and edn_type is not null) "
                        ' The same command now runs the copy. Its only ? sits in the select list,
                        ' where it supplies the new department's code for every copied row.
                        objcommand.CommandText = sQuery
                        objcommand.Parameters.Clear()
                        objcommand.Parameters.AddWithValue("@DP_CODE", DpCode)
                        ' This runs once, after the defaults are stored, and only on first seeding
                        ' of the treatment summary. The history branch does not copy from the
                        ' template.
                        objcommand.ExecuteNonQuery()
                    End If
                Else
                    ' These columns are untyped, so they hold strings; nMax of 12 is kept as "12"
                    ' and written into the SQL text as is. Their names must match the query
                    ' aliases, because ImportRow copies values into dttempOrderDetails by column
                    ' name.
                    dtFinalTable.Columns.Add("MenuName")
                    dtFinalTable.Columns.Add("SDN_SLNO")
                    dtFinalTable.Columns.Add("SortOrder")
                    dtFinalTable.Columns.Add("DispStatus")
                    dtFinalTable.Columns.Add("PrintStatus")
                    dtFinalTable.Columns.Add("TransactionName")
                    dtFinalTable.Columns.Add("CMENU_UNIQUEID")
                    dtFinalTable.Columns.Add("SDN_WEIGHTAGE")

                    ' drNew is reused for every missing section. New rows go into dtFinalTable,
                    ' not dttempOrderDetails, so each Select below checks stored rows only. A row
                    ' added earlier in this pass cannot make a later section look present.
                    Dim drNew As DataRow
                    ' DataTable.Select matches on MenuName alone. A standalone table compares
                    ' case-insensitively, so "Review Of Systems" counts as present for "Review of
                    ' systems". A section stored under any other spelling is treated as missing
                    ' and added again on every call.
                    If dttempOrderDetails.Select("MenuName='Chief Complaints'", "").Length = 0 Then
                        ' Rows are appended to dtFinalTable in list order. That order decides both
                        ' the insert sequence and where the rows land when they are imported into
                        ' the result.
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Chief Complaints"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = 1
                        drNew.Item("SortOrder") = 1
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='History of Complaints'", "").Length = 0 Then
                        ' nMax already holds the department's maximum SDN_SLNO + 1 from the query
                        ' above, and each missing section bumps it before use. With a stored
                        ' maximum of 57, the first section added here gets 59, the next 60, and so
                        ' on.
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "History of Complaints"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 2
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    ' Take a stored maximum of 80 with Review of systems as the only missing
                    ' section that bumps nMax: the query returns 81, the increment makes 82, and
                    ' the section is stored as SDN_SLNO 82 with position 3.
                    If dttempOrderDetails.Select("MenuName='Review of systems'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Review of systems"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 3
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    ' Special Comments is checked and added in the same way. Every check reads the
                    ' original loaded rows, so the outcome of one check never changes another.
                    If dttempOrderDetails.Select("MenuName='Special Comments'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Special Comments"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 4
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    If dttempOrderDetails.Select("MenuName='Physical Examination'", "").Length = 0 Then
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Physical Examination"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = 5
                        drNew.Item("SortOrder") = 5
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    ' Other Examination gets position 6. If the stored maximum is 80 and both
                    ' Other Examination and Past Medical History are missing, they get 82 and 83.
                    If dttempOrderDetails.Select("MenuName='Other Examination'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Other Examination"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 6
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    If dttempOrderDetails.Select("MenuName='Past Medical History'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Past Medical History"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 7
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Past Surgical History'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Past Surgical History"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 8
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    ' When Social History is already stored, its Select returns at least one row
                    ' and this block is skipped. nMax is then left untouched for the sections
                    ' after it.
                    If dttempOrderDetails.Select("MenuName='Social History'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Social History"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 9
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    ' Family History gets position 10. A stored Family Disease History row does
                    ' not satisfy this filter, which is an equality on the whole name.
                    If dttempOrderDetails.Select("MenuName='Family History'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Family History"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 10
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    ' Reports and Notes gets position 11. The Select's second argument is an empty
                    ' sort string, and only the length of the returned array is used.
                    If dttempOrderDetails.Select("MenuName='Reports and Notes'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Reports and Notes"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 11
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Dynamic Pages'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Dynamic Pages"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 12
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    ' Diagnosis gets position 13. If the stored maximum is 80 and only Diagnosis
                    ' and Allergies are missing, nMax goes 81, 82, 83, so they are inserted as 82
                    ' and 83.
                    If dttempOrderDetails.Select("MenuName='Diagnosis'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Diagnosis"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 13
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Allergies'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Allergies"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 14
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    ' Treatment gets position 15. The SortOrder integer goes into a string column
                    ' as "15" and is written unquoted into the insert, where Oracle reads it as
                    ' the number 15.
                    If dttempOrderDetails.Select("MenuName='Treatment'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Treatment"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 15
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Prescription'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Prescription"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 16
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Immunization'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Immunization"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 17
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    ' Paediatric Information gets position 18, with the same spelling as the
                    ' seeded row. A department seeded earlier therefore finds it and skips this
                    ' block.
                    If dttempOrderDetails.Select("MenuName='Paediatric Information'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Paediatric Information"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 18
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    If dttempOrderDetails.Select("MenuName='Reference Request'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Reference Request"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 19
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    ' Investigation gets position 20. The treatment summary and history lists both
                    ' hold Investigation, and each branch checks rows of its own type only.
                    If dttempOrderDetails.Select("MenuName='Investigation'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Investigation"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 20
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Radiology Order'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Radiology Order"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 21
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    ' Vitals gets position 22. With a stored maximum of 80 and only Vitals and
                    ' Pain Score missing, nMax goes 81, 82, 83: Vitals is stored as 82 and Pain
                    ' Score as 83.
                    If dttempOrderDetails.Select("MenuName='Vitals'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Vitals"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 22
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Emergency Medicine'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Emergency Medicine"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 23
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Medication History'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Medication History"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 24
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Tele Advice'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Tele Advice"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 25
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Observation Notes'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Observation Notes"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 26
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Dialysis Request'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Dialysis Request"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 27
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Pain Score'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Pain Score"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 28
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    ' HTML Dynamic Form Count is added with PrintStatus N, like its seeded
                    ' counterpart. A section restored here therefore prints the same way as a
                    ' seeded one.
                    If dttempOrderDetails.Select("MenuName='HTML Dynamic Form Count'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "HTML Dynamic Form Count"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 29
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "N"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    ' Patient Files is restored with PrintStatus N as well. It keeps position 30,
                    ' matching its seeded row.
                    If dttempOrderDetails.Select("MenuName='Patient Files'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Patient Files"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 30
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "N"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Clinical Problem'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Clinical Problem"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 31
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Past and Personal History'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Past and Personal History"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 32
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Eye Examination'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Eye Examination"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 33
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    ' Family Disease History gets position 34, and its check is independent of the
                    ' Family History check above.
                    If dttempOrderDetails.Select("MenuName='Family Disease History'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Family Disease History"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 34
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Surgery Request'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Surgery Request"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 35
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    ' Physio Request gets position 36 in this list, while the history list places
                    ' its own Physio Request at 11.
                    If dttempOrderDetails.Select("MenuName='Physio Request'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Physio Request"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 36
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    If dttempOrderDetails.Select("MenuName='Physiotherapy Result'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Physiotherapy Result"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 37
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    ' Operation Notes, plural, gets position 38, matching the seeded name, so a
                    ' seeded department skips it.
                    If dttempOrderDetails.Select("MenuName='Operation Notes'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Operation Notes"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 38
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    If dttempOrderDetails.Select("MenuName='Graphical Assessment'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Graphical Assessment"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 39
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    If dttempOrderDetails.Select("MenuName='Migrated Data'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Migrated Data"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 40
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    ' Obstetrics appears only in this list, not among the seeded defaults. The
                    ' call after a first seeding therefore finds it missing, inserts it with
                    ' position 41 and appends it to the result.
                    If dttempOrderDetails.Select("MenuName='Obstetrics'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Obstetrics"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 41
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    If dttempOrderDetails.Select("MenuName='Review On'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Review On"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 42
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If
                    ' Infertility gets position 43, the same value its seeded row carries. A
                    ' restored Infertility row therefore sorts where a seeded one would.
                    If dttempOrderDetails.Select("MenuName='Infertility'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Infertility"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 43
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    ' idx counts the imported rows, so dtFinalTable.Rows(idx) can be read inside
                    ' the For Each alongside dr.
                    Dim idx As Integer = 0
                    ' The missing sections are merged into the result only when they are also
                    ' stored. With an empty DpCode, the additions in dtFinalTable are dropped and
                    ' the caller sees only the loaded rows.
                    If Not DpCode = "" Then
                        ' The loop iterates dtFinalTable and writes into dttempOrderDetails.
                        ' Importing into the other table does not disturb the enumeration.
                        For Each dr As DataRow In dtFinalTable.Rows
                            ' There is one insert per missing section, in the order the sections
                            ' were added to dtFinalTable. SDN_SLNO and SortOrder come out of the
                            ' string columns and are written unquoted, so "82" becomes the number
                            ' 82 in the statement.
                            sQuery = "Insert into SUMMARYDISPORDER(SDN_SLNO, SDC_MENUNAME, CMODULE, SDC_TYPE, SDN_ORDER, SDD_EDTDATE, SDC_DISPSTATUS, SDC_PRINTSTATUS,"

                            sQuery = sQuery & "SDC_TransactionName,DP_CODE,CMENU_UNIQUEID) values("
                            ' SDC_TYPE and CMODULE are fixed literals, so every added row is
                            ' stored as a treatment summary row with CMODULE 'WE'. SDN_WEIGHTAGE
                            ' is not written, so on a later read it comes back through nvl as 0
                            ' unless the column has another default.
                            sQuery = sQuery & "" & dr.Item("SDN_SLNO") & ",'" & dr.Item("MenuName") & "','WE','TREATMENT SUMMARY'," & dr.Item("SortOrder") & ",sysdate,"
                            ' No space removal is applied here. A section restored by this path
                            ' stores CMENU_UNIQUEID as, for example, Pain Score, while a seeded
                            ' department holds PainScore.
                            sQuery = sQuery & "'" & dr.Item("DispStatus") & "','" & dr.Item("PrintStatus") & "','" & dr.Item("MenuName") & "',?,'" & dr.Item("CMENU_UNIQUEID") & "')"
                            objcommand.CommandText = sQuery
                            objcommand.Parameters.Clear()
                            objcommand.Parameters.AddWithValue("@DP_CODE", DpCode)
                            ' Each insert commits on its own, as in the seeding loop. If the third
                            ' staged insert fails, the first two are stored and imported, and the
                            ' Catch returns the loaded rows plus those two.
                            objcommand.ExecuteNonQuery()
                            ' idx follows the For Each position, so dtFinalTable.Rows(idx) is the
                            ' same row as dr. ImportRow matches columns by name. Because
                            ' dtFinalTable has no EDN_TYPE column, the merged rows carry a null
                            ' EDN_TYPE in the returned table.
                            dttempOrderDetails.ImportRow(dtFinalTable.Rows(idx))
                            ' idx moves in step with dr, so the next pass imports the next staged
                            ' row.
                            idx = idx + 1
                        Next
                    End If
                End If
            ElseIf sType = "HISTORY" Then
                ' History numbering is drawn from the same per-department maximum as the treatment
                ' summary. Seeding one type after the other therefore continues the sequence
                ' rather than restarting it.
                Dim nMax As Double = 0
                sQuery = "Select nvl(max(SDN_SLNO),0)+1 from SUMMARYDISPORDER "
                sQuery = sQuery & " where DP_CODE=?"
                objcommand.CommandText = sQuery
                objcommand.Parameters.Clear()
                ' This binds the same department code as the treatment summary branch. An empty or
                ' Nothing code yields nMax 1, for the same Oracle NULL reason.
                objcommand.Parameters.AddWithValue("@DP_CODE", If(DpCode, ""))
                ' If the department already holds 42 treatment rows numbered 1 to 42, nMax comes
                ' back as 43.
                nMax = objcommand.ExecuteScalar()

                ' As in the treatment summary branch, no rows means nothing is stored for HISTORY
                ' in this department. The full history default list is built, which differs from
                ' the treatment summary list in both names and order.
                If dttempOrderDetails.Rows.Count = 0 Then
                    ' drOrder is reused for the 15 history defaults in the same pattern as the
                    ' treatment list. Unassigned columns such as EDN_TYPE stay DBNull.
                    Dim drOrder As DataRow
                    drOrder = dttempOrderDetails.NewRow()
                    ' Diagnosis leads the history defaults at position 1, while the treatment
                    ' summary list starts with "Chief Complaints".
                    drOrder.Item("MenuName") = "Diagnosis"
                    ' Continuing the example where nMax is 43, Diagnosis is stored as SDN_SLNO 43
                    ' with CMENU_UNIQUEID Diagnosis.
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 1
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1


                    ' Allergies takes history position 2 and SDN_SLNO 44 in that example.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Allergies"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 2
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Complaints takes position 3 and SDN_SLNO 45 in that example. It is a
                    ' different name from Chief Complaints and from Other Complaints below.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Complaints"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 3
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Other Complaints takes position 4 and SDN_SLNO 46 in that example. Its
                    ' stored CMENU_UNIQUEID is OtherComplaints.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Other Complaints"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 4
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Clinical Problem takes position 5 and SDN_SLNO 47 in that example.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Clinical Problem"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 5
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Operation Note, singular, takes position 6 and SDN_SLNO 48 in that example.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Operation Note"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 6
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Investigation takes position 7 and SDN_SLNO 49 in that example.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Investigation"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 7
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Prescription takes position 8 and SDN_SLNO 50 in that example.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Prescription"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 8
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Surgery Details takes position 9 and SDN_SLNO 51 in that example. It is
                    ' stored as SurgeryDetails in CMENU_UNIQUEID.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Surgery Details"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 9
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"

                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Vitals takes position 10 and SDN_SLNO 52 in that example.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Vitals"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 10
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Physio Request takes position 11 and SDN_SLNO 53 in that example.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Physio Request"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 11
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Physiotherapy Result takes position 12 and SDN_SLNO 54 in that example.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Physiotherapy Result"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 12
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1


                    ' Graphical Assessment takes position 13 and SDN_SLNO 55 in that example.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Graphical Assessment"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 13
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Review On takes SDN_SLNO 56 in that example.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Review On"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 13
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    dttempOrderDetails.Rows.Add(drOrder)
                    nMax = nMax + 1

                    ' Reference Request takes position 15 and SDN_SLNO 57 in that example.
                    drOrder = dttempOrderDetails.NewRow()
                    drOrder.Item("MenuName") = "Reference Request"
                    drOrder.Item("CMENU_UNIQUEID") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_SLNO") = nMax
                    drOrder.Item("SortOrder") = 15
                    drOrder.Item("DispStatus") = "Y"
                    drOrder.Item("PrintStatus") = "Y"
                    drOrder.Item("TransactionName") = drOrder.Item("MenuName")
                    drOrder.Item("SDN_WEIGHTAGE") = 0
                    ' This is the last history default, so nMax is not advanced. The 15 history
                    ' rows span nMax to nMax + 14. If the department's highest SDN_SLNO is 42,
                    ' they take 43 to 57.
                    dttempOrderDetails.Rows.Add(drOrder)

                    ' VB treats a Nothing DpCode as equal to "". Not DpCode = "" is therefore
                    ' False for both, and the history defaults are returned without being stored.
                    If Not DpCode = "" Then
                        ' The table holds only the 15 rows just built, so each of them becomes one
                        ' insert.
                        For Each dr As DataRow In dttempOrderDetails.Rows
                            sQuery = "Insert into SUMMARYDISPORDER(SDN_SLNO, SDC_MENUNAME, CMODULE, SDC_TYPE, SDN_ORDER, SDD_EDTDATE, SDC_DISPSTATUS, SDC_PRINTSTATUS,SDC_TransactionName,"
                            sQuery = sQuery & "DP_CODE,CMENU_UNIQUEID) values("
                            ' History rows use the same insert shape as the treatment summary,
                            ' with SDC_TYPE fixed to 'HISTORY'. The menu name is also written as
                            ' SDC_TransactionName.
                            sQuery = sQuery & "" & dr.Item("SDN_SLNO") & ",'" & dr.Item("MenuName") & "','WE','HISTORY'," & dr.Item("SortOrder") & ",sysdate,'" & dr.Item("DispStatus") & "',"
                            ' The spaces are removed from CMENU_UNIQUEID only in the stored value:
                            ' "Review On" is written as "ReviewOn", while the returned row keeps
                            ' "Review On".
                            sQuery = sQuery & "'" & dr.Item("PrintStatus") & "','" & dr.Item("MenuName") & "',?,'" & dr.Item("CMENU_UNIQUEID").ToString.Replace(" ", "") & "')"
                            objcommand.CommandText = sQuery
                            objcommand.Parameters.Clear()
                            objcommand.Parameters.AddWithValue("@DP_CODE", DpCode)
                            ' The inserts run one by one with no transaction. If one fails midway,
                            ' the earlier history rows stay stored, and the next call takes the
                            ' Else path for HISTORY.
                            objcommand.ExecuteNonQuery()
                        Next

                    End If
                Else
                    ' These columns have the same string-typed layout as the treatment summary
                    ' branch and must match the query aliases for ImportRow. EDN_TYPE is left out,
                    ' so merged history rows return with a null EDN_TYPE.
                    dtFinalTable.Columns.Add("MenuName")
                    dtFinalTable.Columns.Add("SDN_SLNO")
                    dtFinalTable.Columns.Add("SortOrder")
                    dtFinalTable.Columns.Add("DispStatus")
                    dtFinalTable.Columns.Add("PrintStatus")
                    dtFinalTable.Columns.Add("TransactionName")
                    dtFinalTable.Columns.Add("CMENU_UNIQUEID")
                    dtFinalTable.Columns.Add("SDN_WEIGHTAGE")

                    ' drNew stages each missing history section, and the checks read only the
                    ' loaded HISTORY rows.
                    Dim drNew As DataRow

                    ' Each history section is checked by MenuName with the same case-insensitive
                    ' Select, and added only when no loaded row carries that name.
                    If dttempOrderDetails.Select("MenuName='Diagnosis'", "").Length = 0 Then
                        ' nMax is bumped before use here, as in the treatment branch. With a
                        ' stored maximum of 57 and Diagnosis missing, it goes from 58 to 59, and
                        ' Diagnosis is stored as 59.
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Diagnosis"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 1
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Allergies'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Allergies"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 2
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    ' The filter is an equality, so a stored Other Complaints or Chief Complaints
                    ' row does not count as Complaints.
                    If dttempOrderDetails.Select("MenuName='Complaints'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Complaints"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 3
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0

                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Other Complaints'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Other Complaints"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 4
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Clinical Problem'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Clinical Problem"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 5
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    ' This check looks for Operation Note, singular. A history row stored as
                    ' Operation Notes would not satisfy it.
                    If dttempOrderDetails.Select("MenuName='Operation Note'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Operation Note"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 6
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Investigation'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Investigation"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 7
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Prescription'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Prescription"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 8
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    ' Surgery Details gets position 9. If the loaded rows lack only this section
                    ' and Vitals, with a maximum of 57, they are stored as 59 and 60.
                    If dttempOrderDetails.Select("MenuName='Surgery Details'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Surgery Details"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 9
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Vitals'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Vitals"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 10
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Physio Request'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Physio Request"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 11
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Physiotherapy Result'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Physiotherapy Result"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 12
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If


                    If dttempOrderDetails.Select("MenuName='Graphical Assessment'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Graphical Assessment"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 13
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    If dttempOrderDetails.Select("MenuName='Review On'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Review On"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 13
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If


                    ' Reference Request, at position 15, is the last history check. Once it
                    ' finishes, nMax holds the highest SDN_SLNO handed out in this call.
                    If dttempOrderDetails.Select("MenuName='Reference Request'", "").Length = 0 Then
                        nMax = nMax + 1
                        drNew = dtFinalTable.NewRow
                        drNew.Item("MenuName") = "Reference Request"
                        drNew.Item("CMENU_UNIQUEID") = drNew.Item("MenuName")
                        drNew.Item("SDN_SLNO") = nMax
                        drNew.Item("SortOrder") = 15
                        drNew.Item("DispStatus") = "Y"
                        drNew.Item("PrintStatus") = "Y"
                        drNew.Item("TransactionName") = drNew.Item("MenuName")
                        drNew.Item("SDN_WEIGHTAGE") = 0
                        dtFinalTable.Rows.Add(drNew)
                    End If

                    ' idx mirrors the For Each position over dtFinalTable, as in the treatment
                    ' branch.
                    Dim idx As Integer = 0
                    If Not DpCode = "" Then
                        ' Only sections that were missing reach this loop. Sections already stored
                        ' are neither rewritten nor reordered.
                        For Each dr As DataRow In dtFinalTable.Rows
                            ' Each restored row is written under SDC_TYPE HISTORY with CMODULE WE,
                            ' and only DP_CODE is bound.
                            sQuery = "Insert into SUMMARYDISPORDER(SDN_SLNO, SDC_MENUNAME, CMODULE, SDC_TYPE, SDN_ORDER, SDD_EDTDATE, SDC_DISPSTATUS, SDC_PRINTSTATUS,"
                            sQuery = sQuery & "SDC_TransactionName,DP_CODE,CMENU_UNIQUEID) values("
                            sQuery = sQuery & "" & dr.Item("SDN_SLNO") & ",'" & dr.Item("MenuName") & "','WE','HISTORY'," & dr.Item("SortOrder") & ",sysdate,"
                            ' Here CMENU_UNIQUEID is written as held in the row, spaces included,
                            ' so "Other Complaints" is stored with its space.
                            sQuery = sQuery & "'" & dr.Item("DispStatus") & "','" & dr.Item("PrintStatus") & "','" & dr.Item("MenuName") & "',?,'" & dr.Item("CMENU_UNIQUEID") & "')"
                            objcommand.CommandText = sQuery
                            objcommand.Parameters.Clear()
                            objcommand.Parameters.AddWithValue("@DP_CODE", DpCode)
                            ' A failure here leaves the earlier missing sections stored and
                            ' imported, and the Catch returns the table in that state.
                            objcommand.ExecuteNonQuery()

                            ' The merged history row is appended after the loaded rows. The
                            ' returned table is therefore ordered by SDN_ORDER first, followed by
                            ' the additions in list order.
                            dttempOrderDetails.ImportRow(dtFinalTable.Rows(idx))
                            idx = idx + 1
                        Next
                    End If
                End If

            End If
            ' The connection is closed before the return, but Finally disposes it as well. Every
            ' early exit through the Catch block still releases the connection.
            clsObjectConnection.Close()
            ' VB compares Nothing as equal to "", so a Nothing sType also lands in the Else
            ' branch. Any other sType, apart from the two handled above, returns the loaded rows
            ' as they are, with nothing seeded.
            If sType <> "" Then
                ' The same DataTable the load filled is returned. Callers receive the select's
                ' columns, such as MenuName, SortOrder and EDN_TYPE, plus any seeded or merged
                ' rows.
                Return dttempOrderDetails
            Else
                ' Clear removes the rows but keeps the columns, so a caller binding to MenuName,
                ' SortOrder and the rest still finds the schema.
                dttempOrderDetails.Clear()
                ' This is reached only when sType is empty or Nothing. The first select still ran,
                ' with an empty SDC_TYPE bound, before this point.
                Return dttempOrderDetails
            End If

        Catch ex As Exception
            ' The log line records the class, the method, the exception message and the raw URL of
            ' the current request, followed by the exception object itself.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The partly built table is returned on failure. It may hold loaded rows, or default
            ' rows that were built in memory but never stored, so an empty or short result does
            ' not prove the department has no sections.
            Return dttempOrderDetails
        Finally
            ' Finally runs after the Return value has been chosen, so the command and connection
            ' are released on the success path and the failure path alike. Disposing a connection
            ' that is already closed has no further effect.
            objcommand.Dispose()
            ' Both objects were created before the Try, so neither reference is Nothing here, even
            ' when reading the connection string or opening the connection failed.
            clsObjectConnection.Dispose()

        End Try
    End Function

End Class
