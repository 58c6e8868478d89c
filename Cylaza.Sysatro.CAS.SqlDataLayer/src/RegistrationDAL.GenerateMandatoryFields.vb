' Seeds MANDATORYFIELDS for one user and hospital from a fixed catalogue of module, screen and
' field entries. GenerateMandatoryFields opens an OLE DB connection and a transaction, then reads
' the stored rows once through Getdetails. From that one snapshot it queues insert statements: the
' whole catalogue, or only the missing entries of one module. The queue passes through a
' MandatoryfieldDTO to a loop that runs each statement on one shared command. That command is
' bound to two positional values, the user code and the session's HoCode. The Boolean result tells
' whether the transaction was committed after the loop or rolled back in the Catch.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO

Partial Public Class RegistrationDAL
    ''' <summary>
    ''' Seeds MANDATORYFIELDS rows with MDC_REQ 'N' for the user in us_code and the hospital code
    ''' held in session. If the existing-rows lookup is empty, all modules are seeded and cmodule is
    ''' ignored. Otherwise only the absent fields of cmodule are added. All inserts share one
    ''' transaction. Returns True after a commit, including when nothing needed inserting. Returns
    ''' False after any exception, which is logged and not rethrown, so callers see only the
    ''' Boolean.
    ''' </summary>
    Public Function GenerateMandatoryFields(ByVal cmodule As String, ByVal us_code As String) As Boolean
        ' One instance serves both ends of the call. It supplies the connection string before the
        ' connection opens, and it writes the log entry in the Catch, which needs it even when the
        ' failure happened during Open.
        Dim cAppSettings As New AppSettings
        ' Created without a connection string, so that reading the string and opening the
        ' connection both happen inside the Try, where a failure is caught. The Finally disposes
        ' this object on every path, including when Open never succeeded.
        Dim oCn As New OleDb.OleDbConnection
        ' A single command runs every queued insert. Its two parameters are attached once and only
        ' CommandText changes between statements. A new command per statement would therefore
        ' carry no bound values unless both were added again.
        Dim oCmd As New OleDb.OleDbCommand
        ' Receives each statement's text in turn. After the loop it holds the text of the last
        ' statement executed, and it keeps its initial value when nothing was queued.
        Dim sQuery As String = ""
        ' This empty table is replaced by the Getdetails result before anything reads it. The
        ' row-count branch and every Select below work on the stored rows, not on this instance.
        Dim oDtbl As New DataTable
        ' The queued list is assigned to this object's SQL property, and both the count test and
        ' the execution loop read it from there rather than from the local list.
        Dim ma As New MandatoryfieldDTO
        ' Holds one field's match count at a time. Each check assigns it afresh before testing it,
        ' so a nonzero count for one field can never suppress the insert of the next field.
        Dim bcount As Integer
        ' Each queued statement gets its own instance through New before GenerateSql is set. The
        ' list therefore ends up with one object per insert, in the order the Add calls ran.
        Dim sql As New GenerateMandatoryDto
        ' The Add order is the execution order. The full path fills this list with 95 statements.
        ' A per-module call adds between none and that module's total, for example 0 to 50 for OP
        ' or 0 to 1 for TH.
        Dim mandatory As New List(Of GenerateMandatoryDto)
        ' Starts as Nothing so the Catch can tell whether a transaction had begun. A failure while
        ' reading the connection string or opening the connection leaves it unset, and then there
        ' is nothing to roll back.
        Dim txn As OleDb.OleDbTransaction = Nothing
        ' Every step from reading the connection string to the commit sits inside this Try. A
        ' failure at any of them leads to the same rollback, log entry and False result.
        Try
            ' Fetched from AppSettings on every call. A malformed string raises either when
            ' assigned or at Open. In both cases the Catch runs while txn is still Nothing, so
            ' only the log entry and the False result follow.
            oCn.ConnectionString = cAppSettings.GetConnectionString()
            ' The connection must be open before BeginTransaction, which raises on a closed
            ' connection.
            oCn.Open()
            ' Attaching the connection first is allowed. The command needs its Transaction set
            ' only before it executes, which the lines below take care of.
            oCmd.Connection = oCn
            ' Each ExecuteNonQuery overwrites this value. After the loop it holds the row count of
            ' the final statement only, and it stays 0 when nothing ran.
            Dim Rowaff As Integer = 0
            ' The transaction begins before the stored rows are read and before anything is
            ' queued. It therefore spans every insert this call makes, whichever branch queued
            ' them.
            txn = oCn.BeginTransaction()
            ' OLE DB refuses to run a command on a connection with a pending local transaction
            ' unless the command's Transaction is set. This assignment must stay after
            ' BeginTransaction and before the first ExecuteNonQuery.
            oCmd.Transaction = txn
            ' This result is read once, before any insert runs, so rows queued during this call
            ' are not seen by the checks below. Each field appears only once per list, so one call
            ' never queues the same field twice. The branch depends only on whether the result has
            ' rows, and the checks read its MDC_MODULE, MDC_SCREEN and MDC_FIELD columns.
            oDtbl = Getdetails("")
            ' An empty result means nothing is seeded yet, and the full list for every module is
            ' queued whatever cmodule holds. When rows exist, only the module named by cmodule is
            ' checked field by field. Other modules are left alone even if some of their fields
            ' are absent. Counted by screen, the full list holds 95 statements: 20 for IP, 16 for
            ' CA, 50 for OP, 2 for BL, 1 for TH, 2 for LR, 3 for PS and 1 for WP. The per-module
            ' branch repeats the same entries. A field added, removed or renamed here must be
            ' changed there too, or the two paths will seed different sets.
            If oDtbl.Rows.Count = 0 Then
                ' Birth entry screen of the IP module, 6 fields. In every statement of both lists
                ' only US_CODE and MDC_MHCODE are bound. Module, screen, field, description and
                ' the 'N' default are literal text. MDD_EDITDATE takes Oracle's SYSDATE as each
                ' insert executes, so rows from one call can differ by the seconds the call takes.
                sql = New GenerateMandatoryDto
                ' The space between 'IP' and the comma is ignored by SQL, so this row stores the
                ' module text IP like every other entry. The IP case below queues this same
                ' statement text when its check finds no stored match.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP' ,'BIRTH ENTRY','brn_apgarscore','Apgar Score','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Field codes and descriptions are embedded as quoted literals. A new entry whose
                ' code or description contains an apostrophe must double it, both here and in the
                ' matching Select filter. Otherwise the statement or the filter fails to parse,
                ' and the Catch rolls back the whole call.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','BIRTH ENTRY','gv_code','Gravida','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' No check guards the entries of this branch. The only condition is the empty
                ' snapshot tested above, so all 95 statements are queued whenever that snapshot
                ' has no rows, whatever module was passed in.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','BIRTH ENTRY','pr_code','Para','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Fourth of the six BIRTH ENTRY entries. If a later IP call finds any five of
                ' these six stored, it queues exactly the one that is absent, and nothing else for
                ' this screen.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','BIRTH ENTRY','brn_pregduration','Pregnancy Duration','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' BIRTH ENTRY and DEATH ENTRY share the descriptions 'Authority Inform Date' and
                ' 'Register Number', but the field codes differ (brd_ against drd_, brc_ against
                ' drc_). Each screen's rows are told apart by both screen and field.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','BIRTH ENTRY','brd_reportdt','Authority Inform Date','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Last BIRTH ENTRY entry, bringing the group to 6. In a later IP call, a snapshot
                ' holding all six queues none of them.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','BIRTH ENTRY','brc_regno','Register Number','N',?,SYSDATE,?)"
                mandatory.Add(sql)

                ' Death entry screen, 2 fields. The same MDC_FIELD name may appear under several
                ' screens, and each pairing of screen and field is its own row.
                sql = New GenerateMandatoryDto
                ' The full list places DEATH ENTRY right after BIRTH ENTRY, and the IP case keeps
                ' the same order. When all IP rows are missing, both paths execute the IP
                ' statements in the same sequence.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','DEATH ENTRY','drd_reportdt','Authority Inform Date','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' With this entry the IP count reaches 8 of its 20: six birth entries plus two
                ' death entries.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','DEATH ENTRY','drc_regno','Register Number','N',?,SYSDATE,?)"
                mandatory.Add(sql)

                ' IP advance screen, 2 fields.
                sql = New GenerateMandatoryDto
                ' IP ADVANCE and OP ADVANCE are separate screens with no field codes in common.
                ' ad_code and arc_cardno are seeded only here, while the OP screen uses
                ' Arc_CheqDate, Arc_ChequNo and Arc_Ref.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADVANCE','ad_code','Advance Type','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADVANCE','arc_cardno','Card Number','N',?,SYSDATE,?)"
                mandatory.Add(sql)

                ' Receipt entry screen, 1 field.
                sql = New GenerateMandatoryDto
                ' Irc_CardNo is the only RECEIPT ENTRY field, so the IP case's single check for it
                ' is the only guard for that screen. Removing either copy leaves the screen seeded
                ' on one path only.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','RECEIPT ENTRY','Irc_CardNo','Card Number','N',?,SYSDATE,?)"
                mandatory.Add(sql)

                ' IP admission screen, 9 fields. Its date-of-birth field is 'Ptd_Dob', while the
                ' CA screens use 'ptd_dob'. These stay distinct rows because the screens differ.
                sql = New GenerateMandatoryDto
                ' IP ADMISSION holds 9 of IP's 20 entries, the largest IP group. It is queued
                ' last, so in an all-missing IP call its nine inserts run after the eleven for the
                ' other IP screens.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','ipc_admittypcode','Admission Type','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' The description here is 'DOB', while the CA screens describe their date-of-birth
                ' rows as 'Patient DOB'. The text is stored exactly as given for each row.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','Ptd_Dob','DOB','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Ipc_Eccode_Start and Ipc_Eccode are separate fields. The Select filter uses '='
                ' rather than LIKE, so a stored Ipc_Eccode_Start row does not count as Ipc_Eccode,
                ' and the reverse holds too.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','Ipc_Eccode_Start','Encounter Start Type','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','Ipc_Eccode','Encounter Type','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' rg_code is seeded for IP ADMISSION and OP NEW REGISTRATION, but not for OP
                ' VISIT. An OP call therefore never queues rg_code under the visit screen.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','rg_code','Region','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Ptc_FatherName and Ptc_MotherName are seeded only for this IP screen. No CA or
                ' OP screen carries them, so only an IP call or the full path ever inserts them.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','Ptc_FatherName','Father Name','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','Ptc_Guardian','Guardian Name','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','Ptc_MotherName','Mother Name','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Last IP entry of the full list. When an IP call finds only this one missing, it
                ' queues a single statement, and the loop then runs once with the same two bound
                ' values.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','Ptc_Loadd1','Permanent Address','N',?,SYSDATE,?)"
                mandatory.Add(sql)

                ' CA registration screen, 9 fields.
                sql = New GenerateMandatoryDto
                ' CA begins here with 9 REGISTRATION entries followed by 7 REVISIT entries, 16 in
                ' all. They are queued in the same order the CA case checks them.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','Ptc_CnCode','Country of Residence','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Ptc_Loadd2 is seeded for CA REGISTRATION and OP VISIT with the same description.
                ' The two rows differ in module and screen, so each has its own check and its own
                ' insert.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','Ptc_Loadd2','Emirates/States','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Ptc_CivilCardNo here and Ptc_CivilcardNo on the OP screens differ only in letter
                ' case. They sit in different modules, so the case-insensitive Select never has to
                ' tell them apart.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','Ptc_CivilCardNo','National ID','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Vsc_Eccode_Start and Vsc_Eccode are CA's encounter fields, distinct from IP's
                ' Ipc_ codes. None of these rows satisfies a check in the other module.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','Vsc_Eccode_Start','Encounter Start Type','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','Vsc_Eccode','Encounter Type','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Ptc_Mobile here and ptc_mobile on the OP screens differ only in case. Each is
                ' checked within its own module, so neither affects the other's insert.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','Ptc_Mobile','Mobile Number','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Ptc_Nationality is spelled the same way in CA and OP. It is seeded on four
                ' screens: both CA screens and both OP patient screens, each as a separate row.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','Ptc_Nationality','Nationality','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','ptd_dob','Patient DOB','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' vt_code closes the REGISTRATION group at 9 entries. The same code also appears
                ' on CA REVISIT and on both OP patient screens, each as its own row.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','vt_code','Visa Status','N',?,SYSDATE,?)"
                mandatory.Add(sql)

                ' CA revisit screen, 7 fields. It repeats the registration fields except
                ' 'Ptc_Loadd2' and 'Ptc_CivilCardNo', which are seeded only for registration.
                sql = New GenerateMandatoryDto
                ' REVISIT entries start here. A CA call whose snapshot already holds all 9
                ' REGISTRATION rows but no REVISIT rows queues exactly these 7 statements.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REVISIT','Ptc_CnCode','Country of Residence','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REVISIT','Vsc_Eccode_Start','Encounter Start Type','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REVISIT','Vsc_Eccode','Encounter Type','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REVISIT','Ptc_Mobile','Mobile Number','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REVISIT','Ptc_Nationality','Nationality','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REVISIT','ptd_dob','Patient DOB','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Last CA entry. The CA total is 9 + 7 = 16.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REVISIT','vt_code','Visa Status','N',?,SYSDATE,?)"
                mandatory.Add(sql)

                ' Consolidate bill screen, 3 fields. 'Opc_Cardappcode' here and 'Opc_CardAppCode'
                ' on OP ADVANCE are separate rows because their screens differ.
                sql = New GenerateMandatoryDto
                ' OP begins with its billing screens: 3 CONSOLIDATE BILL entries, 1 refund entry
                ' and 7 OP ADVANCE entries, 11 in all, before the 39 patient-screen entries.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','CONSOLIDATE BILL','Opc_CardName','Name on Card','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','CONSOLIDATE BILL','Opc_Cardappcode','Receipt Number','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Opc_Cardno here matches OP ADVANCE's Opc_CardNo apart from case, and
                ' Opc_CardName appears on both screens. Each pairing of screen and field is
                ' checked separately, so all three card fields are seeded twice within OP.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','CONSOLIDATE BILL','Opc_Cardno','Card Number','N',?,SYSDATE,?)"
                mandatory.Add(sql)

                ' Consolidate bill refund screen, 1 field.
                sql = New GenerateMandatoryDto
                ' CONSOLIDATE BILL REFUND is a different screen from CONSOLIDATE BILL. The filter
                ' compares whole strings with '=', so rows of one screen never count for the other
                ' despite the shared prefix.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','CONSOLIDATE BILL REFUND','Roc_Cardno','Card Number','N',?,SYSDATE,?)"
                mandatory.Add(sql)

                ' OP advance screen, 7 fields.
                sql = New GenerateMandatoryDto
                ' OP ADVANCE holds 7 entries. If an OP call finds 5 of them stored, it queues the
                ' remaining 2, together with whatever is missing on the other OP screens.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP ADVANCE','Arc_CheqDate','Cheque Date','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' The '#' characters in 'Ref# Instrument#' sit inside a quoted SQL literal and are
                ' stored as plain text. Descriptions never enter a Select filter, where '#' would
                ' mark a date value.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP ADVANCE','Arc_ChequNo','Ref# Instrument#','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP ADVANCE','Arc_Ref','Reference','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP ADVANCE','Opc_CardAppCode','Receipt Number','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP ADVANCE','Opc_CardName','Name on Card','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP ADVANCE','Opc_CardNo','Card Number','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Opd_ExpDate ends the billing part of OP. The 39 patient-screen entries that
                ' follow make up the rest of the 50.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP ADVANCE','Opd_ExpDate','Card Expiry Date','N',?,SYSDATE,?)"
                mandatory.Add(sql)

                ' OP new registration screen, 22 fields, the largest group. 'Ptc_Loadd1' is
                ' described as 'Address' here, 'Local Address' on OP VISIT and 'Permanent Address'
                ' on IP ADMISSION, since each description belongs to its own screen's row. The
                ' existence checks ignore MDC_FIELDDESC and MDC_REQ. Editing a description or the
                ' default here therefore affects only rows inserted later, never rows already
                ' stored.
                sql = New GenerateMandatoryDto
                ' OP NEW REGISTRATION's 22 entries follow. For example, an OP call whose snapshot
                ' holds only the 17 OP VISIT rows queues 3 + 1 + 7 + 22 = 33 statements.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','Ptc_Loadd1','Address','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Rpc_Cardno appears on both OP patient screens only; the IP and billing screens
                ' use other card codes. Its two rows are checked only against OP NEW REGISTRATION
                ' and OP VISIT.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','Rpc_Cardno','Card Number','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Ptc_Cncode is the OP spelling, while CA uses Ptc_CnCode. The two never meet in
                ' one check, because each check also fixes the module.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','Ptc_Cncode','Country of Residence','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' ptc_email is seeded only on the two OP patient screens, so no IP or CA row can
                ' satisfy either of its checks.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_email','Email','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','Ptc_CivilcardNo','National ID','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_guardian','Guardian','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_guard_recode','Guardian Relation','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' ptc_language is one of six fields this screen has and OP VISIT lacks. Since the
                ' visit screen also adds one field of its own, it ends with 22 - 6 + 1 = 17
                ' entries.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_language','Language Spoken','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ms_code','Marital Status','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_mobile','Mobile','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','Ptc_Nationality','Nationality','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_relation','Next of Kin - Name','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','re_code','Next of Kin - Relation','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' ptc_pradd2 is described as 'Permanent Address' on both OP patient screens, the
                ' same text IP ADMISSION gives to Ptc_Loadd1. Identical descriptions on different
                ' codes are stored as separate rows.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_pradd2','Permanent Address','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_lophone','Phone','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_lopin','Pin Code','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','rg_code','Region','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','rl_code','Religion','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','Sa_Code','Salutation','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_servno','Service Number','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','st_code','State','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Last of the 22 OP NEW REGISTRATION entries. With the 11 billing entries, 33 OP
                ' statements are queued before the visit screen's 17.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','vt_code','Visa Status','N',?,SYSDATE,?)"
                mandatory.Add(sql)

                ' OP visit screen, 17 fields. Compared with new registration it adds 'Ptc_Loadd2'
                ' and lacks 'ptc_guardian', 'ptc_guard_recode', 'ptc_language', 'ptc_relation',
                ' 're_code' and 'rg_code'.
                sql = New GenerateMandatoryDto
                ' OP VISIT's 17 entries follow. It is the last OP screen, so an OP call that finds
                ' every other OP row stored queues only from this group, up to 17 statements.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','Rpc_Cardno','Card Number','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','Ptc_Cncode','Country of Residence','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','ptc_email','Email','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','Ptc_Loadd2','Emirates/States','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','Ptc_CivilcardNo','National ID','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','Ptc_Loadd1','Local Address','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','ms_code','Marital Status','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','ptc_mobile','Mobile','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','Ptc_Nationality','Nationality','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','ptc_pradd2','Permanent Address','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','ptc_lophone','Phone','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','ptc_lopin','Pin Code','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','rl_code','Religion','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','Sa_Code','Salutation','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','ptc_servno','Service Number','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','st_code','State','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Last OP entry of the full list. OP's total is 3 + 1 + 7 + 22 + 17 = 50.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','vt_code','Visa Status','N',?,SYSDATE,?)"
                mandatory.Add(sql)

                ' BL billing screen, 2 fields.
                sql = New GenerateMandatoryDto
                ' The remaining modules are small: BL 2, TH 1, LR 2, PS 3 and WP 1. These 9, added
                ' to IP's 20, CA's 16 and OP's 50, give the 95 statements of the full list.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('BL' ,'BILLING','Bmc_Docode','Reference Doctor','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('BL' ,'BILLING','Rh_Code','Reference Hospital','N',?,SYSDATE,?)"
                mandatory.Add(sql)

                ' TH theatre booking screen, 1 field.
                sql = New GenerateMandatoryDto
                ' Tbc_Pacdone is TH's only entry. A TH call either queues this one statement or
                ' nothing.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('TH' ,'THEATRE BOOKING','Tbc_Pacdone','PAC Done','N',?,SYSDATE,?)"
                mandatory.Add(sql)

                ' LR module, two screens with 1 field each.
                sql = New GenerateMandatoryDto
                ' LR's two fields sit on different screens, so each screen is a one-field group.
                ' An LR call with one of them stored queues only the other.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('LR' ,'APPROVED RESULT CANCELLATION','Tsc_Reason','Reason','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('LR' ,'FORMATTED FORM RESULT ENTRY','Src_Raddocode','Approve Doctor','N',?,SYSDATE,?)"
                mandatory.Add(sql)

                ' PS module: 2 fields on the purchase order screen and 1 on the store issue
                ' screen.
                sql = New GenerateMandatoryDto
                ' PS seeds two PURCHASE ORDER fields and one STORE ISSUE field. The PS case checks
                ' the two screens independently.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('PS' ,'PURCHASE ORDER','poc_dispatch','Delivery Location','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('PS' ,'PURCHASE ORDER','Poc_Reqhocode','Requested For','N',?,SYSDATE,?)"
                mandatory.Add(sql)
                sql = New GenerateMandatoryDto
                ' Sic_Recvdby is the only STORE ISSUE entry. In the full path it is queued
                ' regardless of the PURCHASE ORDER rows.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('PS' ,'STORE ISSUE','Sic_Recvdby','Received By','N',?,SYSDATE,?)"
                mandatory.Add(sql)

                ' WP appointment screen, 1 field; this is the last entry of the full list.
                sql = New GenerateMandatoryDto
                ' The WP row names its screen 'OP APPOINTMENT'. The WP check filters on module WP,
                ' so a row stored with that screen under module OP would not count for it.
                sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('WP' ,'OP APPOINTMENT','ptc_add1','Address','N',?,SYSDATE,?)"
                mandatory.Add(sql)
            ElseIf oDtbl.Rows.Count <> 0 Then
                ' Only these exact module codes are handled. Any other value, Nothing included,
                ' matches no case and queues nothing, and the method still commits and returns
                ' True.
                Select Case cmodule
                    ' Mirrors the 20 IP entries of the full list. Each field is checked on its
                    ' own, so a module with some rows present gets only the missing ones. For
                    ' example, if 18 of the 20 IP rows exist, exactly 2 inserts are queued.
                    Case "IP"
                        ' This check and the insert below it must name the same module, screen and
                        ' field. If they drift apart, the row is never found and a new copy is
                        ' inserted on every call for this module. DataTable.Select compares
                        ' strings using the table's CaseSensitive setting, which is False unless
                        ' changed, so a stored field spelled in different case still counts as
                        ' present. The filter looks only at module, screen and field. US_CODE and
                        ' MDC_MHCODE are not part of it, so a matching row for any user or
                        ' hospital in the result is enough to skip the insert.
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'BIRTH ENTRY' AND MDC_FIELD='brn_apgarscore'").Count
                        ' Any count above zero skips the insert, including one made up of
                        ' duplicate stored rows. Only a count of zero queues an insert.
                        If bcount = 0 Then
                            ' This is the first statement the IP case can queue, and it holds the
                            ' same position as in the full list. An IP call that finds nothing
                            ' stored for IP queues the same 20 statements, in the same order, as
                            ' the first 20 of the full path.
                            sql = New GenerateMandatoryDto
                            ' This insert text must stay identical to the full-list entry, down to
                            ' the description and the 'N' value. Otherwise rows seeded through the
                            ' full path and rows seeded through this case would carry different
                            ' descriptions for the same field.
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP' ,'BIRTH ENTRY','brn_apgarscore','Apgar Score','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        ' Each filter is a literal string evaluated against the snapshot's rows.
                        ' This case alone runs 20 such evaluations over whatever Getdetails
                        ' returned.
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'BIRTH ENTRY' AND MDC_FIELD='gv_code'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','BIRTH ENTRY','gv_code','Gravida','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        ' If the snapshot lacks a column named in the filter, such as MDC_FIELD,
                        ' Select raises an error. The Catch then rolls back, so nothing is
                        ' inserted and the call returns False.
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'BIRTH ENTRY' AND MDC_FIELD='pr_code'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','BIRTH ENTRY','pr_code','Para','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        ' The expression parser ignores extra spaces between tokens, such as the
                        ' one after 'MDC_SCREEN='. Spaces inside the quoted values are compared,
                        ' so 'BIRTH ENTRY' must keep its single space to match the stored screen.
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'BIRTH ENTRY' AND MDC_FIELD='brn_pregduration'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','BIRTH ENTRY','brn_pregduration','Pregnancy Duration','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        ' For example, a snapshot holding only the brn_apgarscore, gv_code and
                        ' pr_code rows for IP queues three statements from this screen:
                        ' brn_pregduration, brd_reportdt and brc_regno. It also queues all 14
                        ' entries of the other IP screens, 17 in total.
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'BIRTH ENTRY' AND MDC_FIELD='brd_reportdt'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','BIRTH ENTRY','brd_reportdt','Authority Inform Date','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'BIRTH ENTRY' AND MDC_FIELD='brc_regno'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','BIRTH ENTRY','brc_regno','Register Number','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If

                        ' Death entry, 2 checks. The screen is part of the filter, so rows stored
                        ' under BIRTH ENTRY do not satisfy these.
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'DEATH ENTRY' AND MDC_FIELD='drd_reportdt'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','DEATH ENTRY','drd_reportdt','Authority Inform Date','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'DEATH ENTRY' AND MDC_FIELD='drc_regno'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','DEATH ENTRY','drc_regno','Register Number','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If

                        ' IP advance, 2 checks.
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'IP ADVANCE' AND MDC_FIELD='ad_code'").Count
                        ' IP ADVANCE is checked with module 'IP', so an OP ADVANCE row never
                        ' matches here; both module and screen differ.
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADVANCE','ad_code','Advance Type','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'IP ADVANCE' AND MDC_FIELD='arc_cardno'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADVANCE','arc_cardno','Card Number','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If

                        ' Receipt entry, 1 check.
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'RECEIPT ENTRY' AND MDC_FIELD='Irc_CardNo'").Count
                        ' This single check decides whether RECEIPT ENTRY receives any row in this
                        ' call. Its outcome does not depend on any other IP check.
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','RECEIPT ENTRY','Irc_CardNo','Card Number','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If

                        ' IP admission, 9 checks, matching the 9 full-list entries for this
                        ' screen.
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'IP ADMISSION' AND MDC_FIELD='ipc_admittypcode'").Count
                        ' The nine IP ADMISSION checks run in the same order as the full-list
                        ' entries. Missing rows are therefore inserted in catalogue order,
                        ' whichever subset is absent.
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','ipc_admittypcode','Admission Type','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'IP ADMISSION' AND MDC_FIELD='Ptd_Dob'").Count
                        ' Select ignores case by default, so the filter value 'Ptd_Dob' would also
                        ' match a stored 'ptd_dob' under this screen. The CA rows named ptd_dob
                        ' live under module CA and never reach this filter.
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','Ptd_Dob','DOB','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'IP ADMISSION' AND MDC_FIELD='Ipc_Eccode_Start'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','Ipc_Eccode_Start','Encounter Start Type','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'IP ADMISSION' AND MDC_FIELD='Ipc_Eccode'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','Ipc_Eccode','Encounter Type','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'IP ADMISSION' AND MDC_FIELD='rg_code'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','rg_code','Region','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'IP ADMISSION' AND MDC_FIELD='Ptc_FatherName'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','Ptc_FatherName','Father Name','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'IP ADMISSION' AND MDC_FIELD='Ptc_Guardian'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','Ptc_Guardian','Guardian Name','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'IP ADMISSION' AND MDC_FIELD='Ptc_MotherName'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','Ptc_MotherName','Mother Name','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='IP' AND MDC_SCREEN= 'IP ADMISSION' AND MDC_FIELD='Ptc_Loadd1'").Count
                        ' Last IP check. After it the Select Case ends, and control reaches the
                        ' count test with the list holding between 0 and 20 IP statements.
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('IP','IP ADMISSION','Ptc_Loadd1','Permanent Address','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                    ' Mirrors the 16 CA entries of the full list: 9 for registration and 7 for
                    ' revisit.
                    Case "CA"

                        ' Registration and revisit are checked separately, so a field present on
                        ' one screen does not stand in for the same field on the other.
                        bcount = oDtbl.Select("MDC_MODULE='CA' AND MDC_SCREEN= 'REGISTRATION' AND MDC_FIELD='Ptc_CnCode'").Count
                        ' The CA case checks 16 pairings of screen and field. For a snapshot with
                        ' no CA rows but some rows of other modules, all 16 are queued.
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','Ptc_CnCode','Country of Residence','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='CA' AND MDC_SCREEN= 'REGISTRATION' AND MDC_FIELD='Ptc_Loadd2'").Count
                        ' Ptc_Loadd2 is checked only for REGISTRATION. The REVISIT list has no
                        ' such entry, so its absence there never queues anything.
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','Ptc_Loadd2','Emirates/States','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='CA' AND MDC_SCREEN= 'REGISTRATION' AND MDC_FIELD='Ptc_CivilCardNo'").Count
                        ' Ptc_CivilCardNo is also seeded only for registration. Together with
                        ' Ptc_Loadd2 it accounts for REGISTRATION having 9 checks and REVISIT 7.
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','Ptc_CivilCardNo','National ID','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='CA' AND MDC_SCREEN= 'REGISTRATION' AND MDC_FIELD='Vsc_Eccode_Start'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','Vsc_Eccode_Start','Encounter Start Type','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='CA' AND MDC_SCREEN= 'REGISTRATION' AND MDC_FIELD='Vsc_Eccode'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','Vsc_Eccode','Encounter Type','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='CA' AND MDC_SCREEN= 'REGISTRATION' AND MDC_FIELD='Ptc_Mobile'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','Ptc_Mobile','Mobile Number','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='CA' AND MDC_SCREEN= 'REGISTRATION' AND MDC_FIELD='Ptc_Nationality'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','Ptc_Nationality','Nationality','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='CA' AND MDC_SCREEN= 'REGISTRATION' AND MDC_FIELD='ptd_dob'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','ptd_dob','Patient DOB','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='CA' AND MDC_SCREEN= 'REGISTRATION' AND MDC_FIELD='vt_code'").Count
                        ' End of the 9 REGISTRATION checks. A CA call that finds all of them
                        ' stored moves on to REVISIT with nothing queued yet.
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REGISTRATION','vt_code','Visa Status','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If

                        ' Revisit, 7 checks.
                        bcount = oDtbl.Select("MDC_MODULE='CA' AND MDC_SCREEN= 'REVISIT' AND MDC_FIELD='Ptc_CnCode'").Count
                        ' For example, with every REGISTRATION row stored and REVISIT rows present
                        ' only for Ptc_CnCode and vt_code, the 7 REVISIT checks queue 5
                        ' statements.
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REVISIT','Ptc_CnCode','Country of Residence','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='CA' AND MDC_SCREEN= 'REVISIT' AND MDC_FIELD='Vsc_Eccode_Start'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REVISIT','Vsc_Eccode_Start','Encounter Start Type','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='CA' AND MDC_SCREEN= 'REVISIT' AND MDC_FIELD='Vsc_Eccode'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REVISIT','Vsc_Eccode','Encounter Type','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='CA' AND MDC_SCREEN= 'REVISIT' AND MDC_FIELD='Ptc_Mobile'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REVISIT','Ptc_Mobile','Mobile Number','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='CA' AND MDC_SCREEN= 'REVISIT' AND MDC_FIELD='Ptc_Nationality'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REVISIT','Ptc_Nationality','Nationality','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='CA' AND MDC_SCREEN= 'REVISIT' AND MDC_FIELD='ptd_dob'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REVISIT','ptd_dob','Patient DOB','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='CA' AND MDC_SCREEN= 'REVISIT' AND MDC_FIELD='vt_code'").Count
                        ' Final CA check. At this point the list holds between 0 and 16 CA
                        ' statements.
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('CA','REVISIT','vt_code','Visa Status','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If

                    ' Mirrors the 50 OP entries of the full list: 3 consolidate bill, 1 refund, 7
                    ' advance, 22 new registration and 17 visit.
                    Case "OP"
                        ' This field code also appears on OP ADVANCE further down. The screen is
                        ' part of the filter, so an OP ADVANCE row for Opc_CardName does not stop
                        ' this CONSOLIDATE BILL insert.
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'CONSOLIDATE BILL' AND MDC_FIELD='Opc_CardName'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','CONSOLIDATE BILL','Opc_CardName','Name on Card','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'CONSOLIDATE BILL' AND MDC_FIELD='Opc_Cardappcode'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','CONSOLIDATE BILL','Opc_Cardappcode','Receipt Number','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'CONSOLIDATE BILL' AND MDC_FIELD='Opc_Cardno'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','CONSOLIDATE BILL','Opc_Cardno','Card Number','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If

                        ' Consolidate bill refund, 1 check.
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'CONSOLIDATE BILL REFUND' AND MDC_FIELD='Roc_Cardno'").Count
                        ' The refund screen has one field, so this single check decides whether
                        ' CONSOLIDATE BILL REFUND gets a row in this call.
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','CONSOLIDATE BILL REFUND','Roc_Cardno','Card Number','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If

                        ' OP advance, 7 checks.
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP ADVANCE' AND MDC_FIELD='Arc_CheqDate'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP ADVANCE','Arc_CheqDate','Cheque Date','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP ADVANCE' AND MDC_FIELD='Arc_ChequNo'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP ADVANCE','Arc_ChequNo','Ref# Instrument#','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP ADVANCE' AND MDC_FIELD='Arc_Ref'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP ADVANCE','Arc_Ref','Reference','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP ADVANCE' AND MDC_FIELD='Opc_CardAppCode'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP ADVANCE','Opc_CardAppCode','Receipt Number','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP ADVANCE' AND MDC_FIELD='Opc_CardName'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP ADVANCE','Opc_CardName','Name on Card','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP ADVANCE' AND MDC_FIELD='Opc_CardNo'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP ADVANCE','Opc_CardNo','Card Number','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP ADVANCE' AND MDC_FIELD='Opd_ExpDate'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP ADVANCE','Opd_ExpDate','Card Expiry Date','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If

                        ' OP new registration, 22 checks.
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='Ptc_Loadd1'").Count
                        ' First of the 22 NEW REGISTRATION checks. For example, a snapshot with
                        ' all 11 billing rows stored and nothing for this screen or OP VISIT
                        ' queues 22 + 17 = 39 statements.
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','Ptc_Loadd1','Address','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='Rpc_Cardno'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','Rpc_Cardno','Card Number','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='Ptc_Cncode'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','Ptc_Cncode','Country of Residence','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='ptc_email'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_email','Email','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='Ptc_CivilcardNo'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','Ptc_CivilcardNo','National ID','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        ' ptc_guardian here and IP's Ptc_Guardian differ in module, so the IP row
                        ' never satisfies this OP check.
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='ptc_guardian'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_guardian','Guardian','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='ptc_guard_recode'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_guard_recode','Guardian Relation','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='ptc_language'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_language','Language Spoken','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='ms_code'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ms_code','Marital Status','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='ptc_mobile'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_mobile','Mobile','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='Ptc_Nationality'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','Ptc_Nationality','Nationality','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        ' ptc_relation and re_code are checked one after the other but
                        ' independently, so one can be present while the other is still queued.
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='ptc_relation'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_relation','Next of Kin - Name','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='re_code'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','re_code','Next of Kin - Relation','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='ptc_pradd2'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_pradd2','Permanent Address','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='ptc_lophone'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_lophone','Phone','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='ptc_lopin'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_lopin','Pin Code','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='rg_code'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','rg_code','Region','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='rl_code'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','rl_code','Religion','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='Sa_Code'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','Sa_Code','Salutation','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='ptc_servno'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','ptc_servno','Service Number','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='st_code'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','st_code','State','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        ' After the last NEW REGISTRATION check the list holds at most 33 OP
                        ' statements. The 17 visit checks that follow can bring it to 50.
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP NEW REGISTRATION' AND MDC_FIELD='vt_code'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP NEW REGISTRATION','vt_code','Visa Status','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If

                        ' OP visit, 17 checks.
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='Rpc_Cardno'").Count
                        ' The OP VISIT checks share 16 field codes with the NEW REGISTRATION
                        ' checks above. The screen value in each filter keeps rows of one screen
                        ' from satisfying a check for the other.
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','Rpc_Cardno','Card Number','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='Ptc_Cncode'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','Ptc_Cncode','Country of Residence','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='ptc_email'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','ptc_email','Email','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        ' Ptc_Loadd2 is the only OP VISIT check with no NEW REGISTRATION
                        ' counterpart.
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='Ptc_Loadd2'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','Ptc_Loadd2','Emirates/States','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='Ptc_CivilcardNo'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','Ptc_CivilcardNo','National ID','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='Ptc_Loadd1'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','Ptc_Loadd1','Local Address','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='ms_code'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','ms_code','Marital Status','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='ptc_mobile'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','ptc_mobile','Mobile','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='Ptc_Nationality'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','Ptc_Nationality','Nationality','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='ptc_pradd2'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','ptc_pradd2','Permanent Address','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='ptc_lophone'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','ptc_lophone','Phone','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='ptc_lopin'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','ptc_lopin','Pin Code','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='rl_code'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','rl_code','Religion','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='Sa_Code'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','Sa_Code','Salutation','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='ptc_servno'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','ptc_servno','Service Number','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='st_code'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','st_code','State','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        ' Last OP check. The Select Case ends here for OP, with between 0 and 50
                        ' statements queued.
                        bcount = oDtbl.Select("MDC_MODULE='OP' AND MDC_SCREEN= 'OP VISIT' AND MDC_FIELD='vt_code'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('OP','OP VISIT','vt_code','Visa Status','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If

                    ' Mirrors the 2 BL entries; if only 'Bmc_Docode' is stored, the single insert
                    ' queued is for 'Rh_Code'.
                    Case "BL"

                        ' Both BL checks use the same module and screen, BILLING, and differ only
                        ' in the field. The insert text writes 'BL' followed by a space before the
                        ' comma, which SQL ignores, so this filter without the space still
                        ' matches.
                        bcount = oDtbl.Select("MDC_MODULE='BL' AND MDC_SCREEN= 'BILLING' AND MDC_FIELD='Bmc_Docode'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('BL' ,'BILLING','Bmc_Docode','Reference Doctor','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='BL' AND MDC_SCREEN= 'BILLING' AND MDC_FIELD='Rh_Code'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('BL' ,'BILLING','Rh_Code','Reference Hospital','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                    ' Mirrors the single TH entry.
                    Case "TH"
                        ' Theatre booking has a single check. When it finds the row, a TH call
                        ' reaches the commit with an empty list.
                        bcount = oDtbl.Select("MDC_MODULE='TH' AND MDC_SCREEN= 'THEATRE BOOKING' AND MDC_FIELD='Tbc_Pacdone'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('TH' ,'THEATRE BOOKING','Tbc_Pacdone','PAC Done','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                    ' Mirrors the 2 LR entries, one per screen.
                    Case "LR"
                        ' The LR screen names contain spaces and are compared in full. 'APPROVED
                        ' RESULT CANCELLATION' must match the stored screen apart from letter
                        ' case.
                        bcount = oDtbl.Select("MDC_MODULE='LR' AND MDC_SCREEN= 'APPROVED RESULT CANCELLATION' AND MDC_FIELD='Tsc_Reason'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('LR' ,'APPROVED RESULT CANCELLATION','Tsc_Reason','Reason','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='LR' AND MDC_SCREEN= 'FORMATTED FORM RESULT ENTRY' AND MDC_FIELD='Src_Raddocode'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('LR' ,'FORMATTED FORM RESULT ENTRY','Src_Raddocode','Approve Doctor','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                    ' Mirrors the 3 PS entries across two screens.
                    Case "PS"
                        ' PS runs three checks, two for PURCHASE ORDER and one for STORE ISSUE. A
                        ' snapshot holding both purchase-order rows but no store-issue row queues
                        ' just Sic_Recvdby.
                        bcount = oDtbl.Select("MDC_MODULE='PS' AND MDC_SCREEN= 'PURCHASE ORDER' AND MDC_FIELD='poc_dispatch'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('PS' ,'PURCHASE ORDER','poc_dispatch','Delivery Location','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='PS' AND MDC_SCREEN= 'PURCHASE ORDER' AND MDC_FIELD='Poc_Reqhocode'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('PS' ,'PURCHASE ORDER','Poc_Reqhocode','Requested For','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                        bcount = oDtbl.Select("MDC_MODULE='PS' AND MDC_SCREEN= 'STORE ISSUE' AND MDC_FIELD='Sic_Recvdby'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('PS' ,'STORE ISSUE','Sic_Recvdby','Received By','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                    ' Mirrors the single WP entry.
                    Case "WP"
                        ' The WP check requires module WP and screen 'OP APPOINTMENT' together.
                        ' Stored OP rows do not satisfy it, even though the screen name begins
                        ' with OP.
                        bcount = oDtbl.Select("MDC_MODULE='WP' AND MDC_SCREEN= 'OP APPOINTMENT' AND MDC_FIELD='ptc_add1'").Count
                        If bcount = 0 Then
                            sql = New GenerateMandatoryDto
                            sql.GenerateSql = "Insert into MANDATORYFIELDS (MDC_MODULE,MDC_SCREEN,MDC_FIELD,MDC_FIELDDESC,MDC_REQ,US_CODE,MDD_EDITDATE,MDC_MHCODE) values ('WP' ,'OP APPOINTMENT','ptc_add1','Address','N',?,SYSDATE,?)"
                            mandatory.Add(sql)
                        End If
                End Select

            End If
            ' The queued statements are handed to the DTO and read back from it. The count below
            ' decides whether any parameters are added and any statement runs at all.
            ma.SQL = mandatory
            ' False in two cases: every entry the chosen module checks was already present, or
            ' cmodule matched no case. For example, a TH call whose snapshot already holds the
            ' Tbc_Pacdone row leaves the list at 0. Then no parameter is added, the loop is
            ' skipped, and the commit below closes a transaction that changed nothing. In the full
            ' path the list always holds 95 statements, so this test is true there.
            If ma.SQL.Count > 0 Then
                ' OLE DB binds parameters by position, not by name, so "@us_code" and "@ho_code"
                ' are only labels. Every queued statement has exactly two ? markers: the first
                ' sits under US_CODE and the second under MDC_MHCODE. The user code must therefore
                ' be added before the hospital code. Swapping these two lines would store each
                ' value in the other's column without raising any error. A missing user code is
                ' sent as an empty string rather than Nothing.
                oCmd.Parameters.AddWithValue("@us_code", If(us_code, String.Empty))
                ' The hospital code comes from the session key "HoCode", so this method works only
                ' inside an ASP.NET request with session state. The Catch block also reads
                ' HttpContext.Current. A missing session value is sent as an empty string.
                oCmd.Parameters.AddWithValue("@ho_code", If(CStr(System.Web.HttpContext.Current.Session("HoCode")), String.Empty))
                ' Both parameters are added once, before the loop, and stay on the command while
                ' only CommandText changes. Every statement therefore binds the same two values.
                ' Any statement added to the lists must keep exactly two ? markers in the same
                ' column order, or it will no longer line up with these two parameters.
                For Each iSQL As GenerateMandatoryDto In ma.SQL
                    ' The statement is taken from the DTO as it was queued. It holds no user data
                    ' apart from its two ? markers, so the values stored in US_CODE and MDC_MHCODE
                    ' come only from the parameters bound above.
                    sQuery = iSQL.GenerateSql
                    ' Assigning CommandText leaves the Parameters collection as it is, which lets
                    ' the two values added before the loop serve every statement. Neither
                    ' Connection nor Transaction is reassigned, so each iteration runs on the same
                    ' connection inside the same transaction.
                    oCmd.CommandText = sQuery
                    ' Statements run one at a time, in list order, inside the transaction. The
                    ' first failure jumps to the Catch, and the rollback there also undoes the
                    ' inserts that already succeeded in this call. For example, if the 40th of 95
                    ' statements fails, the 39 rows already inserted are removed too. A call
                    ' either adds every queued row or none.
                    Rowaff = oCmd.ExecuteNonQuery()
                Next
            End If
            ' The commit runs even when the list was empty, so a call with nothing to add still
            ' ends in success.
            txn.Commit()
            ' This Close is reached only on success; the Finally block covers the other paths.
            oCn.Close()
            ' True means the transaction committed. It says nothing about how many rows were
            ' added, which may be none.
            GenerateMandatoryFields = True
        Catch ex As Exception
            ' The rollback discards every insert made so far in this call, leaving the table as it
            ' was before.
            If txn IsNot Nothing Then txn.Rollback()
            ' The log line names the declaring type and this method, the exception message and the
            ' raw URL of the current request; the exception object is passed along as well.
            cAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A caller learns of a failure only through this False; no exception leaves the method
            ' from here.
            GenerateMandatoryFields = False
        Finally
            ' Disposal runs on success and failure alike. Disposing the connection also closes it,
            ' which is why the failure path needs no separate Close.
            oCmd.Dispose()
            ' The connection is disposed after the command that used it. Calling Dispose on a
            ' connection that Close already shut raises no error, so the success path passes
            ' through here too.
            oCn.Dispose()
        End Try
    End Function
End Class
