' Seeds eleven Oracle lookup and configuration tables for the blood bank module with built-in
' default rows. All the work runs through one OleDb connection, one transaction and one reused
' command. The tables are handled one after another in a fixed order. For each table it first
' checks that the table exists in the current schema's user_tables and throws if it does not. It
' then counts the table's rows and inserts the defaults only when the count is zero. Any missing
' table or failed statement rolls back every insert made earlier in the same call; otherwise the
' call commits once at the end.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection

Partial Public Class BloodBankDAL


    ''' <summary>
    ''' Returns True only after every table was found and either already held rows or was seeded,
    ''' and the single Commit succeeded. Returns False after logging and rolling back when any
    ''' statement inside the Try fails, so none of that call's inserts persist. _User is written as
    ''' the user code on the bleeding type, checklist, blood group and component rows. A table that
    ''' already holds a row is skipped as a whole, so repeated calls after a successful seed insert
    ''' nothing and still return True.
    ''' </summary>
    Public Function CheckAndUpdateBaseTableValues(ByVal _User As String, ByVal MHCODE As String) As Boolean
        ' m_AppSetting supplies both the connection string used below and the SaveTextToFile
        ' logger used in the Catch block.
        Dim m_AppSetting As New AppSettings
        Dim oraTrans As OleDb.OleDbTransaction
        Dim oraConn As New OleDb.OleDbConnection
        Dim cmdGen As New OleDb.OleDbCommand
        ' SullRet starts as False, the Boolean default. It is set True only after Commit, so every
        ' path through the Catch returns False.
        Dim SullRet As Boolean
        Dim sSql As String = ""
        Dim sRes As String = ""
        Dim iCount As Integer = 0
        ' Doubles each single quote so the value can sit inside a SQL string literal built by
        ' concatenation. For example, ab'c becomes ab''c, which Oracle reads back as ab'c. This
        ' must happen before the first insert that embeds _User.
        _User = Replace(_User, "'", "''")
        oraConn.ConnectionString = m_AppSetting.GetConnectionString
        ' Open and BeginTransaction run before the Try. A failure here reaches the caller as an
        ' exception instead of a False result, and the Catch rollback does not apply to it.
        oraConn.Open()
        cmdGen.Connection = oraConn
        ' Every statement below is executed through cmdGen with this transaction attached. OleDb
        ' refuses to execute a command on a connection with a pending local transaction unless the
        ' command's Transaction is set. This is also what lets one Rollback undo the inserts for
        ' all tables together.
        oraTrans = oraConn.BeginTransaction()
        cmdGen.Transaction = oraTrans

        Try
            ' user_tables lists only tables owned by the connected schema, and Oracle stores
            ' unquoted table names in upper case, hence the upper() call. The decode turns the row
            ' count into a word. For a count of 1, 0-1 is -1, sign gives -1, and the result is
            ' 'Exists'. For a count of 0, sign(0) is 0, which falls to the default 'NotExists'.
            ' The query therefore always returns exactly one string.
            sSql = "select decode(sign(0-count(*)),-1,'Exists','NotExists') tblStatus from user_tables where table_name=upper('blooddonortypes')"
            cmdGen.CommandText = sSql
            ' ExecuteScalar returns an Object holding the first column of the first row. Here it
            ' is implicitly converted to String, and Trim on the next line removes any surrounding
            ' padding before the comparison.
            sRes = cmdGen.ExecuteScalar
            ' Any result other than 'Exists' takes the Else branch and throws. That sends control
            ' to the Catch, which rolls back whatever earlier blocks inserted in this call.
            If Trim(sRes) = "Exists" Then
                sSql = "select count(*) from blooddonortypes"
                cmdGen.CommandText = sSql
                ' Oracle returns count(*) as a number, and it is converted to Integer on
                ' assignment. Only a count of exactly zero triggers seeding. A partly filled table
                ' is left as it is, so this block never adds duplicates or fills in missing
                ' defaults.
                iCount = cmdGen.ExecuteScalar
                If iCount = 0 Then
                    ' Three donor type rows, each pairing a four-character code with a name. The
                    ' same code values D001, R001 and V001 reappear as keys in other tables below;
                    ' each table keeps its own code space.
                    sSql = "Insert into BLOODDONORTYPES(BDTC_CODE, BDTC_NAME) Values('D001', 'DIRECT')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODDONORTYPES(BDTC_CODE, BDTC_NAME) Values('R001', 'REPLACE')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODDONORTYPES(BDTC_CODE, BDTC_NAME) Values('V001', 'VOLUNTARY')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                End If
            Else
                ' The message text becomes Ex.Message, which the Catch block writes into the log
                ' line.
                Throw New Exception("Table BLOODDONORTYPES not exist")
            End If
            ' Clears the working variables between table blocks. Each of them is reassigned before
            ' it is next read, so the reset does not change any result.
            sRes = "" : sSql = "" : iCount = 0
            ' Same exists-then-empty pattern for the infection list, which is seeded with eight
            ' rows.
            sSql = "select decode(sign(0-count(*)),-1,'Exists','NotExists') tblStatus from user_tables where table_name=upper('bloodinfections')"
            cmdGen.CommandText = sSql
            sRes = cmdGen.ExecuteScalar
            If Trim(sRes) = "Exists" Then
                sSql = "select count(*) from bloodinfections"
                cmdGen.CommandText = sSql
                iCount = cmdGen.ExecuteScalar
                If iCount = 0 Then
                    ' Rows are inserted in a fixed order that does not follow the code values, for
                    ' example B001 comes before H003, H002 and H001. Any ordering by BIC_CODE
                    ' therefore differs from this insertion sequence.
                    sSql = "Insert into BLOODINFECTIONS(BIC_CODE, BIC_NAME) Values('B001', 'High/Low Blood Pressure')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODINFECTIONS(BIC_CODE, BIC_NAME) Values('H003', 'Abnormal Hemoglobin Level')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODINFECTIONS(BIC_CODE, BIC_NAME)  Values('I001', 'Irregud AntiB')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODINFECTIONS(BIC_CODE, BIC_NAME) Values('H002', 'HCV')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODINFECTIONS(BIC_CODE, BIC_NAME) Values('H001', 'HBSAG')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODINFECTIONS(BIC_CODE, BIC_NAME) Values('V001', 'VDRL')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODINFECTIONS(BIC_CODE, BIC_NAME) Values('M001', 'MP')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODINFECTIONS(BIC_CODE, BIC_NAME) Values('A001', 'Anti HIV')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                End If
            Else
                Throw New Exception("Table BLOODINFECTIONS not exist")
            End If
            sRes = "" : sSql = ""
            ' Same pattern for BLOODBACKFRONTDETAILS. iCount is not cleared here, but it is
            ' overwritten by the count query before it is tested.
            sSql = "select decode(sign(0-count(*)),-1,'Exists','NotExists') tblStatus from user_tables where table_name=upper('bloodbackfrontdetails')"
            cmdGen.CommandText = sSql
            sRes = cmdGen.ExecuteScalar
            If Trim(sRes) = "Exists" Then
                sSql = "select count(*) from bloodbackfrontdetails"
                cmdGen.CommandText = sSql
                iCount = cmdGen.ExecuteScalar
                If iCount = 0 Then
                    ' SORDER gives these ten rows an explicit sequence from 1 to 10. The names run
                    ' -A, -B, -AB, -D, AC, BC, OC, SC, Lectin, Anti H. That is the same order as
                    ' the ten flag columns BGC_NEGA through BGC_ANTIH that the BLOODGROUP block
                    ' fills below.
                    sSql = "Insert into BLOODBACKFRONTDETAILS (BBFD_CODE, BBFD_NAME, SORDER) Values ('AM01', '-A', 1)"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODBACKFRONTDETAILS (BBFD_CODE, BBFD_NAME, SORDER) Values ('BM01', '-B', 2)"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODBACKFRONTDETAILS (BBFD_CODE, BBFD_NAME, SORDER) Values ('ABM1', '-AB', 3)"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODBACKFRONTDETAILS (BBFD_CODE, BBFD_NAME, SORDER) Values ('DM01', '-D', 4)"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODBACKFRONTDETAILS (BBFD_CODE, BBFD_NAME, SORDER) Values ('AC01', 'AC', 5)"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODBACKFRONTDETAILS (BBFD_CODE, BBFD_NAME, SORDER) Values ('BC01', 'BC', 6)"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODBACKFRONTDETAILS (BBFD_CODE, BBFD_NAME, SORDER)  Values ('OC01', 'OC', 7)"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODBACKFRONTDETAILS  (BBFD_CODE, BBFD_NAME, SORDER)  Values  ('SC01', 'SC', 8)"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODBACKFRONTDETAILS (BBFD_CODE, BBFD_NAME, SORDER) Values ('L001', 'Lectin', 9)"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODBACKFRONTDETAILS (BBFD_CODE, BBFD_NAME, SORDER) Values ('AH01', 'Anti H', 10)"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                End If
            Else
                Throw New Exception("Table BLOODBACKFRONTDETAILS not exist")
            End If
            sRes = "" : sSql = ""
            ' Same pattern for the bleeding types. These are the first rows in this method that
            ' record who created them (_User) and when (SYSDATE, the database server's clock
            ' rather than the web server's).
            sSql = "select decode(sign(0-count(*)),-1,'Exists','NotExists') tblStatus from user_tables where table_name=upper('bloodbankbleedingtypes')"
            cmdGen.CommandText = sSql
            sRes = cmdGen.ExecuteScalar
            If Trim(sRes) = "Exists" Then
                sSql = "select count(*) from bloodbankbleedingtypes"
                cmdGen.CommandText = sSql
                iCount = cmdGen.ExecuteScalar
                If iCount = 0 Then
                    ' BTN_BLEEDGAP differs per type: 90 for R001, 45 for D001 and 28 for A001.
                    ' BTV_ACTIVESTATUS is 'Y' on all three rows.
                    sSql = "Insert into BLOODBANKBLEEDINGTYPES (BTC_TYPECODE, BTV_TYPENAME, BTV_ENTDATE, BTV_USERCODE, BTV_ACTIVESTATUS, BTN_BLEEDGAP) Values ('R001', 'REGULAR', SYSDATE, '" & _User & "', 'Y',  90)"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODBANKBLEEDINGTYPES (BTC_TYPECODE, BTV_TYPENAME, BTV_ENTDATE, BTV_USERCODE, BTV_ACTIVESTATUS, BTN_BLEEDGAP) Values ('D001', 'DIRECTED', SYSDATE, '" & _User & "', 'Y',  45)"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODBANKBLEEDINGTYPES (BTC_TYPECODE, BTV_TYPENAME, BTV_ENTDATE, BTV_USERCODE, BTV_ACTIVESTATUS, BTN_BLEEDGAP) Values ('A001', 'AUTOLOGOUS', SYSDATE, '" & _User & "', 'Y', 28)"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                End If
            Else
                Throw New Exception("Table BLOODBANKBLEEDINGTYPES not exist")
            End If
            sRes = "" : sSql = ""
            ' Same pattern for COMMONCHECKLIST, seeded with fifteen questionnaire rows that all
            ' carry module code 'BB' and status 'Y'.
            sSql = "select decode(sign(0-count(*)),-1,'Exists','NotExists') tblStatus from user_tables where table_name=upper('commonchecklist')"
            cmdGen.CommandText = sSql
            sRes = cmdGen.ExecuteScalar
            If Trim(sRes) = "Exists" Then
                sSql = "select count(*) from commonchecklist"
                cmdGen.CommandText = sSql
                iCount = cmdGen.ExecuteScalar
                If iCount = 0 Then
                    ' Each checklist row is built as a separate statement, and the column lists
                    ' are not identical across rows. Rows that leave out CCC_YESQUEST or ED_DATE
                    ' get whatever the table supplies for an omitted column. When editing a row,
                    ' keep its column list and its values list the same length and in the same
                    ' order.
                    sSql = " Insert into COMMONCHECKLIST "
                    sSql &= "   (CCN_SLNO, CCC_DESC, CCC_GENDERTYPE, CCC_ANSWER, CCC_YESQUEST, CCC_STATUS, CCC_MODULECODE, CCN_ORDERNO, US_CODE, CR_DATE, ED_DATE) "
                    sSql &= " Values "
                    ' This first row sets CCC_YESQUEST to a single space and ED_DATE to NULL
                    ' explicitly, with CCC_GENDERTYPE 'M' and CCC_ANSWER 'N'. CCN_SLNO runs from 1
                    ' to 15 across the rows. CCN_ORDERNO is set separately and does not always
                    ' match it.
                    sSql &= "   (1, 'Have you eaten today', 'M', 'N', ' ',  "
                    sSql &= "    'Y', 'BB', 0, '" & _User & "',  "
                    sSql &= "    SYSDATE, NULL) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into COMMONCHECKLIST "
                    sSql &= "   (CCN_SLNO, CCC_DESC, CCC_GENDERTYPE, CCC_ANSWER, CCC_STATUS, CCC_MODULECODE, CCN_ORDERNO, US_CODE, CR_DATE) "
                    sSql &= " Values "
                    sSql &= "   (2, 'Are you presently in good health?', 'M', 'N',  "
                    sSql &= "    'Y', 'BB', 1, '" & _User & "', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into COMMONCHECKLIST "
                    sSql &= "   (CCN_SLNO, CCC_DESC, CCC_GENDERTYPE, CCC_ANSWER, CCC_YESQUEST, CCC_STATUS, CCC_MODULECODE, CCN_ORDERNO, US_CODE, CR_DATE, ED_DATE) "
                    sSql &= " Values "
                    ' Row 3 stores CCC_ANSWER 'Y' and a CCC_YESQUEST prompt text, while most other
                    ' rows store 'N'. This is one of the rows that fills the optional CCC_YESQUEST
                    ' column.
                    sSql &= "   (3, 'Have you donated earlier', 'M', 'Y', 'date of last donation ',  "
                    sSql &= "    'Y', 'BB', 3, '" & _User & "',  "
                    sSql &= "    SYSDATE, NULL) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into COMMONCHECKLIST "
                    sSql &= "   (CCN_SLNO, CCC_DESC, CCC_GENDERTYPE, CCC_ANSWER, CCC_YESQUEST, CCC_STATUS, CCC_MODULECODE, CCN_ORDERNO, US_CODE, CR_DATE, ED_DATE) "
                    sSql &= " Values "
                    sSql &= "   (4, 'Have You Heard About The Disease Aids?', 'M', 'N', ' ',  "
                    sSql &= "    'Y', 'BB', 4, '" & _User & "',  "
                    sSql &= "    SYSDATE, NULL) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into COMMONCHECKLIST "
                    sSql &= "   (CCN_SLNO, CCC_DESC, CCC_GENDERTYPE, CCC_ANSWER, CCC_STATUS, CCC_MODULECODE, CCN_ORDERNO, US_CODE, CR_DATE) "
                    sSql &= " Values "
                    sSql &= "   (5, 'Person who inject themselves with drug,have multiple sex partners or same sex partners, are more likely to be infected with the virus causing aids. do you practice any of the above?', 'M', 'N',  "
                    sSql &= "    'Y', 'BB', 5, '" & _User & "', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into COMMONCHECKLIST "
                    sSql &= "   (CCN_SLNO, CCC_DESC, CCC_GENDERTYPE, CCC_ANSWER, CCC_STATUS, CCC_MODULECODE, CCN_ORDERNO, US_CODE, CR_DATE) "
                    sSql &= " Values "
                    sSql &= "   (6, 'In the last 6 month you have persistent cough?', 'M', 'N',  "
                    sSql &= "    'Y', 'BB', 6, '" & _User & "', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into COMMONCHECKLIST "
                    sSql &= "   (CCN_SLNO, CCC_DESC, CCC_GENDERTYPE, CCC_ANSWER, CCC_STATUS, CCC_MODULECODE, CCN_ORDERNO, US_CODE, CR_DATE) "
                    sSql &= " Values "
                    sSql &= "   (7, 'In the last 6 month you have unexplained fever', 'M', 'N',  "
                    sSql &= "    'Y', 'BB', 7, '" & _User & "', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into COMMONCHECKLIST "
                    sSql &= "   (CCN_SLNO, CCC_DESC, CCC_GENDERTYPE, CCC_ANSWER, CCC_STATUS, CCC_MODULECODE, CCN_ORDERNO, US_CODE, CR_DATE) "
                    sSql &= " Values "
                    sSql &= "   (8, 'In the last 6 month you have swollen glands', 'M', 'N',  "
                    sSql &= "    'Y', 'BB', 7, '" & _User & "', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into COMMONCHECKLIST "
                    sSql &= "   (CCN_SLNO, CCC_DESC, CCC_GENDERTYPE, CCC_ANSWER, CCC_YESQUEST, CCC_STATUS, CCC_MODULECODE, CCN_ORDERNO, US_CODE, CR_DATE) "
                    sSql &= " Values "
                    ' Row 9 stores CCC_ANSWER 'Y' and a CCC_YESQUEST prompt, and it names
                    ' CCC_YESQUEST but not ED_DATE in its column list.
                    sSql &= "   (9, 'In the last 6 month you have any other disease', 'M', 'Y', 'If yes mention..',  "
                    sSql &= "    'Y', 'BB', 8, '" & _User & "', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into COMMONCHECKLIST "
                    sSql &= "   (CCN_SLNO, CCC_DESC, CCC_GENDERTYPE, CCC_ANSWER, CCC_STATUS, CCC_MODULECODE, CCN_ORDERNO, US_CODE, CR_DATE) "
                    sSql &= " Values "
                    sSql &= "   (10, 'Ever received a transplant or graft (organ, bone marrow, cornea, dura mater, bone, etc.)?', 'M', 'N',  "
                    sSql &= "    'Y', 'BB', 8, '" & _User & "', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into COMMONCHECKLIST "
                    sSql &= "   (CCN_SLNO, CCC_DESC, CCC_GENDERTYPE, CCC_ANSWER, CCC_STATUS, CCC_MODULECODE, CCN_ORDERNO, US_CODE, CR_DATE) "
                    sSql &= " Values "
                    sSql &= "   (11, 'Ever suffered from anaemia or any blood disorder?', 'M', 'N',  "
                    sSql &= "    'Y', 'BB', 10, '" & _User & "', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into COMMONCHECKLIST "
                    sSql &= "   (CCN_SLNO, CCC_DESC, CCC_GENDERTYPE, CCC_ANSWER, CCC_STATUS, CCC_MODULECODE, CCN_ORDERNO, US_CODE, CR_DATE) "
                    sSql &= " Values "
                    ' From row 12 onward CCC_GENDERTYPE is 'F' instead of the 'M' used by rows 1
                    ' through 11.
                    sSql &= "   (12, 'Have You Been Pregnant In The Last 6 Months?', 'F', 'N',  "
                    sSql &= "    'Y', 'BB', 10, '" & _User & "', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into COMMONCHECKLIST "
                    sSql &= "   (CCN_SLNO, CCC_DESC, CCC_GENDERTYPE, CCC_ANSWER, CCC_STATUS, CCC_MODULECODE, CCN_ORDERNO, US_CODE, CR_DATE) "
                    sSql &= " Values "
                    sSql &= "   (13, 'Are You Breast Feeding Now?', 'F', 'N',  "
                    sSql &= "    'Y', 'BB', 11, '" & _User & "', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into COMMONCHECKLIST "
                    sSql &= "   (CCN_SLNO, CCC_DESC, CCC_GENDERTYPE, CCC_ANSWER, CCC_STATUS, CCC_MODULECODE, CCN_ORDERNO, US_CODE, CR_DATE) "
                    sSql &= " Values "
                    sSql &= "   (14, 'Have You Had An Abortion In The Last 6 Months?', 'F', 'N',  "
                    sSql &= "    'Y', 'BB', 12, '" & _User & "', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into COMMONCHECKLIST "
                    sSql &= "   (CCN_SLNO, CCC_DESC, CCC_GENDERTYPE, CCC_ANSWER, CCC_STATUS, CCC_MODULECODE, CCN_ORDERNO, US_CODE, CR_DATE) "
                    sSql &= " Values "
                    ' Row 15 stores CCC_ANSWER 'Y' without a CCC_YESQUEST value, since that column
                    ' is absent from this statement's column list.
                    sSql &= "   (15, 'Do You Have A Baby Less Than A Year?', 'F', 'Y',  "
                    sSql &= "    'Y', 'BB', 15, '" & _User & "', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                End If
            Else
                Throw New Exception("Table COMMONCHECKLIST not exist")
            End If
            sRes = "" : sSql = ""
            ' Same pattern for BLOODGROUP, seeded with eleven rows.
            sSql = "select decode(sign(0-count(*)),-1,'Exists','NotExists') tblStatus from user_tables where table_name=upper('bloodgroup')"
            cmdGen.CommandText = sSql
            sRes = cmdGen.ExecuteScalar
            If Trim(sRes) = "Exists" Then
                sSql = "select count(*) from bloodgroup"
                cmdGen.CommandText = sSql
                iCount = cmdGen.ExecuteScalar
                If iCount = 0 Then
                    ' The 17 values are positional against the column list. For this first row:
                    ' BG_CODE 'A002', BGC_NAME 'A', BGC_RHTYPE 'N', BGC_STATUS 'Y', then ten flags
                    ' BGC_NEGA through BGC_ANTIH ('P','N','N','N','P','N','P','N','P','P'), then
                    ' US_CODE, BGC_ALIAS and BGD_EDDATE. BGC_ALIAS joins the name with the Rh
                    ' sign, so 'A' with 'N' gives 'A-' here and 'A' with 'P' gives 'A+' in row
                    ' A001.
                    sSql = " Insert into BLOODGROUP "
                    sSql &= "   (BG_CODE, BGC_NAME, BGC_RHTYPE, BGC_STATUS, BGC_NEGA, BGC_NEGB, BGC_NEGAB, BGC_NEGD, BGC_AC, BGC_BC, BGC_OC, BGC_SC, BGC_LECTIN, BGC_ANTIH, US_CODE, BGC_ALIAS, BGD_EDDATE) "
                    sSql &= " Values "
                    sSql &= "   ('A002', 'A', 'N', 'Y', 'P',  "
                    sSql &= "    'N', 'N', 'N', 'P', 'N',  "
                    sSql &= "    'P', 'N', 'P', 'P', '" & _User & "',  "
                    sSql &= "    'A-', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into BLOODGROUP "
                    sSql &= "   (BG_CODE, BGC_NAME, BGC_RHTYPE, BGC_STATUS, BGC_NEGA, BGC_NEGB, BGC_NEGAB, BGC_NEGD, BGC_AC, BGC_BC, BGC_OC, BGC_SC, BGC_LECTIN, BGC_ANTIH, US_CODE, BGC_ALIAS, BGD_EDDATE) "
                    sSql &= " Values "
                    sSql &= "   ('B001', 'B', 'P', 'Y', 'N',  "
                    sSql &= "    'N', 'N', 'N', 'N', 'P',  "
                    sSql &= "    'N', 'N', 'N', 'N', '" & _User & "',  "
                    sSql &= "    'B+', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into BLOODGROUP "
                    sSql &= "   (BG_CODE, BGC_NAME, BGC_RHTYPE, BGC_STATUS, BGC_NEGA, BGC_NEGB, BGC_NEGAB, BGC_NEGD, BGC_AC, BGC_BC, BGC_OC, BGC_SC, BGC_LECTIN, BGC_ANTIH, US_CODE, BGC_ALIAS, BGD_EDDATE) "
                    sSql &= " Values "
                    ' B002 sets all ten flag columns to 'P'. C001 and O002 below do the same.
                    sSql &= "   ('B002', 'B', 'N', 'Y', 'P',  "
                    sSql &= "    'P', 'P', 'P', 'P', 'P',  "
                    sSql &= "    'P', 'P', 'P', 'P', '" & _User & "',  "
                    sSql &= "    'B-', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into BLOODGROUP "
                    sSql &= "   (BG_CODE, BGC_NAME, BGC_RHTYPE, BGC_STATUS, BGC_NEGA, BGC_NEGB, BGC_NEGAB, BGC_NEGD, BGC_AC, BGC_BC, BGC_OC, BGC_SC, BGC_LECTIN, BGC_ANTIH, US_CODE, BGC_ALIAS, BGD_EDDATE) "
                    sSql &= " Values "
                    sSql &= "   ('A003', 'AB', 'P', 'Y', 'N',  "
                    sSql &= "    'P', 'P', 'P', 'P', 'N',  "
                    sSql &= "    'P', 'P', 'P', 'P', '" & _User & "',  "
                    sSql &= "    'AB+', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into BLOODGROUP "
                    sSql &= "   (BG_CODE, BGC_NAME, BGC_RHTYPE, BGC_STATUS, BGC_NEGA, BGC_NEGB, BGC_NEGAB, BGC_NEGD, BGC_AC, BGC_BC, BGC_OC, BGC_SC, BGC_LECTIN, BGC_ANTIH, US_CODE, BGC_ALIAS, BGD_EDDATE) "
                    sSql &= " Values "
                    sSql &= "   ('O001', 'O', 'P', 'Y', 'P',  "
                    sSql &= "    'P', 'P', 'N', 'N', 'P',  "
                    sSql &= "    'P', 'P', 'N', 'N', '" & _User & "',  "
                    sSql &= "    'O+', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into BLOODGROUP "
                    sSql &= "   (BG_CODE, BGC_NAME, BGC_RHTYPE, BGC_STATUS, BGC_NEGA, BGC_NEGB, BGC_NEGAB, BGC_NEGD, BGC_AC, BGC_BC, BGC_OC, BGC_SC, BGC_LECTIN, BGC_ANTIH, US_CODE, BGC_ALIAS, BGD_EDDATE) "
                    sSql &= " Values "
                    sSql &= "   ('A004', 'AB', 'N', 'Y', 'P',  "
                    sSql &= "    'N', 'N', 'P', 'P', 'P',  "
                    sSql &= "    'P', 'N', 'P', 'N', '" & _User & "',  "
                    sSql &= "    'AB-', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into BLOODGROUP "
                    sSql &= "   (BG_CODE, BGC_NAME, BGC_RHTYPE, BGC_STATUS, BGC_NEGA, BGC_NEGB, BGC_NEGAB, BGC_NEGD, BGC_AC, BGC_BC, BGC_OC, BGC_SC, BGC_LECTIN, BGC_ANTIH, US_CODE, BGC_ALIAS, BGD_EDDATE) "
                    sSql &= " Values "
                    sSql &= "   ('C001', 'C', 'P', 'Y', 'P',  "
                    sSql &= "    'P', 'P', 'P', 'P', 'P',  "
                    sSql &= "    'P', 'P', 'P', 'P', '" & _User & "',  "
                    sSql &= "    'C+', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into BLOODGROUP "
                    sSql &= "   (BG_CODE, BGC_NAME, BGC_RHTYPE, BGC_STATUS, BGC_NEGA, BGC_NEGB, BGC_NEGAB, BGC_NEGD, BGC_AC, BGC_BC, BGC_OC, BGC_SC, BGC_LECTIN, BGC_ANTIH, US_CODE, BGC_ALIAS, BGD_EDDATE) "
                    sSql &= " Values "
                    sSql &= "   ('A005', 'AC', 'P', 'Y', 'P',  "
                    sSql &= "    'N', 'N', 'N', 'N', 'P',  "
                    sSql &= "    'N', 'N', 'N', 'N', '" & _User & "',  "
                    sSql &= "    'AC+', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into BLOODGROUP "
                    sSql &= "   (BG_CODE, BGC_NAME, BGC_RHTYPE, BGC_STATUS, BGC_NEGA, BGC_NEGB, BGC_NEGAB, BGC_NEGD, BGC_AC, BGC_BC, BGC_OC, BGC_SC, BGC_LECTIN, BGC_ANTIH, US_CODE, BGC_ALIAS, BGD_EDDATE) "
                    sSql &= " Values "
                    sSql &= "   ('B003', 'BH', 'P', 'Y', 'Y',  "
                    sSql &= "    'Y', 'Y', 'Y', 'Y', 'Y',  "
                    sSql &= "    'Y', 'Y', 'Y', 'Y', '" & _User & "',  "
                    sSql &= "    'BH+', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into BLOODGROUP "
                    sSql &= "   (BG_CODE, BGC_NAME, BGC_RHTYPE, BGC_STATUS, BGC_NEGA, BGC_NEGB, BGC_NEGAB, BGC_NEGD, BGC_AC, BGC_BC, BGC_OC, BGC_SC, BGC_LECTIN, BGC_ANTIH, US_CODE, BGC_ALIAS, BGD_EDDATE) "
                    sSql &= " Values "
                    ' The BG_CODE values do not follow the alias order. A001 (A+) is inserted near
                    ' the end, after A002 (A-), so nothing should rely on code order matching
                    ' blood group order.
                    sSql &= "   ('A001', 'A', 'P', 'Y', 'N',  "
                    sSql &= "    'N', 'N', 'N', 'P', 'N',  "
                    sSql &= "    'N', 'N', 'N', 'N', '" & _User & "',  "
                    sSql &= "    'A+', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into BLOODGROUP "
                    sSql &= "   (BG_CODE, BGC_NAME, BGC_RHTYPE, BGC_STATUS, BGC_NEGA, BGC_NEGB, BGC_NEGAB, BGC_NEGD, BGC_AC, BGC_BC, BGC_OC, BGC_SC, BGC_LECTIN, BGC_ANTIH, US_CODE, BGC_ALIAS, BGD_EDDATE) "
                    sSql &= " Values "
                    sSql &= "   ('O002', 'O', 'N', 'Y', 'P',  "
                    sSql &= "    'P', 'P', 'P', 'P', 'P',  "
                    sSql &= "    'P', 'P', 'P', 'P', '" & _User & "',  "
                    sSql &= "    'O-', SYSDATE) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                End If
            Else
                Throw New Exception("Table BLOODGROUP not exist")
            End If
            sRes = "" : sSql = ""
            ' Same pattern for BLOODCOMPONENT, seeded with five components.
            sSql = "select decode(sign(0-count(*)),-1,'Exists','NotExists') tblStatus from user_tables where table_name=upper('bloodcomponent')"
            cmdGen.CommandText = sSql
            sRes = cmdGen.ExecuteScalar
            If Trim(sRes) = "Exists" Then
                sSql = "select count(*) from bloodcomponent"
                cmdGen.CommandText = sSql
                iCount = cmdGen.ExecuteScalar
                If iCount = 0 Then
                    ' Each row pairs BCC_EXPTYPE, either 'D' or 'M', with a numeric BCN_EXPLIMIT.
                    ' For example, F001 stores 'D' with 25, and C001 stores 'M' with 1. All five
                    ' rows use BCN_DEFAULTBLOODVOLUME 90 and status 'Y'.
                    sSql = " Insert into BLOODCOMPONENT "
                    sSql &= "   (BC_CODE, BCC_COMPONENTNAME, BCC_ALIAS, BCC_EXPTYPE, BCN_EXPLIMIT, US_CODE, BCD_EDDATE, BCC_STATUS, BCN_DEFAULTBLOODVOLUME) "
                    sSql &= " Values "
                    sSql &= "   ('F001', 'FFP', 'FFP', 'D', 25,  "
                    sSql &= "    '" & _User & "', SYSDATE, 'Y', 90) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into BLOODCOMPONENT "
                    sSql &= "   (BC_CODE, BCC_COMPONENTNAME, BCC_ALIAS, BCC_EXPTYPE, BCN_EXPLIMIT, US_CODE, BCD_EDDATE, BCC_STATUS, BCN_DEFAULTBLOODVOLUME) "
                    sSql &= " Values "
                    sSql &= "   ('C001', 'CRYO', 'CRYO', 'M', 1,  "
                    sSql &= "    '" & _User & "', SYSDATE, 'Y', 90) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into BLOODCOMPONENT "
                    sSql &= "   (BC_CODE, BCC_COMPONENTNAME, BCC_ALIAS, BCC_EXPTYPE, BCN_EXPLIMIT, US_CODE, BCD_EDDATE, BCC_STATUS, BCN_DEFAULTBLOODVOLUME) "
                    sSql &= " Values "
                    sSql &= "   ('P001', 'PLC', 'PLC', 'M', 3,  "
                    sSql &= "    '" & _User & "', SYSDATE, 'Y', 90) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into BLOODCOMPONENT "
                    sSql &= "   (BC_CODE, BCC_COMPONENTNAME, BCC_ALIAS, BCC_EXPTYPE, BCN_EXPLIMIT, US_CODE, BCD_EDDATE, BCC_STATUS, BCN_DEFAULTBLOODVOLUME) "
                    sSql &= " Values "
                    ' The code R001 on this RBC row is the component code that every BLOODRBCTYPES
                    ' row seeded below points to. That link only holds when this block actually
                    ' ran; if BLOODCOMPONENT already had rows, R001 is not guaranteed to exist.
                    sSql &= "   ('R001', 'RBC', 'RBC', 'M', 4,  "
                    sSql &= "    '" & _User & "', SYSDATE, 'Y', 90) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into BLOODCOMPONENT "
                    sSql &= "   (BC_CODE, BCC_COMPONENTNAME, BCC_ALIAS, BCC_EXPTYPE, BCN_EXPLIMIT, US_CODE, BCD_EDDATE, BCC_STATUS, BCN_DEFAULTBLOODVOLUME) "
                    sSql &= " Values "
                    ' Whole Blood uses code W002 and alias 'WB', so its alias differs from its
                    ' component name, unlike the other four rows.
                    sSql &= "   ('W002', 'Whole Blood', 'WB', 'D', 42,  "
                    sSql &= "    '" & _User & "', SYSDATE, 'Y', 90) "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                End If
            Else
                Throw New Exception("Table BLOODCOMPONENT not exist")
            End If
            sRes = "" : sSql = ""
            ' Same pattern for BLOODRBCTYPES, seeded with four subtypes that all belong to
            ' component code R001.
            sSql = "select decode(sign(0-count(*)),-1,'Exists','NotExists') tblStatus from user_tables where table_name=upper('bloodrbctypes')"
            cmdGen.CommandText = sSql
            sRes = cmdGen.ExecuteScalar
            If Trim(sRes) = "Exists" Then
                sSql = "select count(*) from bloodrbctypes"
                cmdGen.CommandText = sSql
                iCount = cmdGen.ExecuteScalar
                If iCount = 0 Then
                    ' BRT_TYPECODE is written as a digit followed by three spaces, four characters
                    ' in all. Code that looks up these rows by type code should compare against
                    ' that padded form or trim it first.
                    sSql = "Insert into BLOODRBCTYPES   (BRT_TYPECODE, BRT_COMPONENTCODE, BRT_TYPENAME) Values   ('1   ', 'R001', 'Packed')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODRBCTYPES   (BRT_TYPECODE, BRT_COMPONENTCODE, BRT_TYPENAME) Values   ('2   ', 'R001', 'Washed')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODRBCTYPES   (BRT_TYPECODE, BRT_COMPONENTCODE, BRT_TYPENAME) Values   ('3   ', 'R001', 'Leukoreduced')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODRBCTYPES   (BRT_TYPECODE, BRT_COMPONENTCODE, BRT_TYPENAME) Values   ('4   ', 'R001', 'Pediatric/Divided')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                End If
            Else
                Throw New Exception("Table BLOODRBCTYPES not exist")
            End If
            sRes = "" : sSql = ""
            ' Same pattern for BLOODBAGTYPE, seeded with four active bag types: single, double,
            ' triple and penta.
            sSql = "select decode(sign(0-count(*)),-1,'Exists','NotExists') tblStatus from user_tables where table_name=upper('bloodbagtype')"
            cmdGen.CommandText = sSql
            sRes = cmdGen.ExecuteScalar
            If Trim(sRes) = "Exists" Then
                sSql = "select count(*) from bloodbagtype"
                cmdGen.CommandText = sSql
                iCount = cmdGen.ExecuteScalar
                If iCount = 0 Then
                    sSql = "Insert into BLOODBAGTYPE (BT_CODE, BTC_NAME, BTC_STATUS) Values ('S001', 'SINGLE BAG', 'Y')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODBAGTYPE (BT_CODE, BTC_NAME, BTC_STATUS)  Values ('D001', 'DOUBLE BAGS', 'Y')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODBAGTYPE (BT_CODE, BTC_NAME, BTC_STATUS) Values ('T001', 'TRIPLE BAGS', 'Y')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = "Insert into BLOODBAGTYPE (BT_CODE, BTC_NAME, BTC_STATUS) Values ('P001', 'PENTA BAGS', 'Y')"
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                End If
            Else
                Throw New Exception("Table BLOODBAGTYPE not exist")
            End If
            sRes = "" : sSql = ""
            ' Same pattern for BLOODBANKPARAMETER, seeded with exactly one row of module-wide
            ' settings.
            sSql = "select decode(sign(0-count(*)),-1,'Exists','NotExists') tblStatus from user_tables where table_name=upper('bloodbankparameter')"
            cmdGen.CommandText = sSql
            sRes = cmdGen.ExecuteScalar
            If Trim(sRes) = "Exists" Then
                sSql = "select count(*) from bloodbankparameter"
                cmdGen.CommandText = sSql
                iCount = cmdGen.ExecuteScalar
                If iCount = 0 Then
                    sSql = " Insert into BLOODBANKPARAMETER "
                    ' Twenty-four columns map positionally onto twenty-four values, so adding or
                    ' removing a column means editing both lists in step. As traced: BL_PR 'P',
                    ' BLC_POSDAYS 42, BLC_NEGDAYS 42, BLN_CROSS 0, BLN_ISSUE 0, BSN_WEIGHT 45, the
                    ' four blood pressure bounds 120/120/80/80, BSN_HAEMO 12, BSN_HAEMO_UPPER 17,
                    ' BSN_TEMP 98, PG_CODE NULL, the three volume columns 350/450/350,
                    ' BLC_DEFAULTBLEEDINGTYPE NULL, 'Y', BSN_MINAGE 18, 'Y', MHC_DEFBBOUCODE NULL,
                    ' BSN_MAXAGE 60 and BSC_BAGGENTYPE 'AUTO'.
                    sSql &= "(BL_PR, BLC_POSDAYS, BLC_NEGDAYS, BLN_CROSS, BLN_ISSUE, BSN_WEIGHT, BSN_SBPU, BSN_DBPU, BSN_SBPL, BSN_DBPL, BSN_HAEMO, BSN_HAEMO_UPPER, BSN_TEMP, PG_CODE, MW45TO55BV, MWABOVE55BV, FWABOVE45BV, BLC_DEFAULTBLEEDINGTYPE, BLC_COMPONENTISSUEASSERVICE, BSN_MINAGE, BLC_ENABLEDETAILEDTRANFUSE, MHC_DEFBBOUCODE, BSN_MAXAGE, BSC_BAGGENTYPE) "
                    sSql &= "Values "
                    sSql &= "('P', 42, 42, 0, 0,  "
                    sSql &= "45, 120, 120, 80, 80,  "
                    sSql &= "12, 17, 98, NULL,  "
                    sSql &= "350, 450, 350,  "
                    sSql &= "NULL, 'Y', 18, 'Y', NULL, 60, 'AUTO') "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                End If
            Else
                Throw New Exception("Table BLOODBANKPARAMETER not exist")
            End If
            sRes = "" : sSql = ""
            ' The mixed-case name works because upper() turns 'BloodCrossMatchParameters' into
            ' 'BLOODCROSSMATCHPARAMETERS'. The unquoted identifier in the count query is folded to
            ' upper case by Oracle in the same way.
            sSql = "select decode(sign(0-count(*)),-1,'Exists','NotExists') tblStatus from user_tables where table_name=upper('BloodCrossMatchParameters')"
            cmdGen.CommandText = sSql
            sRes = cmdGen.ExecuteScalar
            If Trim(sRes) = "Exists" Then
                sSql = "select count(*) from BloodCrossMatchParameters"
                cmdGen.CommandText = sSql
                iCount = cmdGen.ExecuteScalar
                If iCount = 0 Then
                    sSql = " Insert into BLOODCROSSMATCHPARAMETERS "
                    sSql &= "(BCMP_ID, BCMP_NAME, BCMP_SORTID, BCMP_VALUE, BCMP_ENTDATE, BCMP_ACTIVE) "
                    sSql &= "Values "
                    ' Three cross-match results are seeded. BCMP_ID and BCMP_SORTID are both 1, 2
                    ' and 3, and BCMP_VALUE stores the one-letter values 'C', 'I' and 'N'.
                    sSql &= "(1, 'Compatible', 1, 'C', SYSDATE,  "
                    sSql &= "'Y') "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into BLOODCROSSMATCHPARAMETERS "
                    sSql &= "(BCMP_ID, BCMP_NAME, BCMP_SORTID, BCMP_VALUE, BCMP_ENTDATE, BCMP_ACTIVE) "
                    sSql &= "Values "
                    sSql &= "(2, 'Incompatible', 2, 'I', SYSDATE,  "
                    sSql &= "'Y') "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                    sSql = " Insert into BLOODCROSSMATCHPARAMETERS "
                    sSql &= "(BCMP_ID, BCMP_NAME, BCMP_SORTID, BCMP_VALUE, BCMP_ENTDATE, BCMP_ACTIVE) "
                    sSql &= "Values "
                    sSql &= "(3, 'Not Applicable', 3, 'N', SYSDATE,  "
                    sSql &= "'Y') "
                    cmdGen.CommandText = sSql
                    cmdGen.ExecuteNonQuery()
                End If
            Else
                Throw New Exception("Table BloodCrossMatchParameters not exist")
            End If
            sRes = "" : sSql = ""
            ' Commit has to come before Close. Closing a connection with a pending transaction
            ' rolls that transaction back, which would discard every insert above.
            oraTrans.Commit()
            oraConn.Close()
            ' Reached only after every table block passed and the commit succeeded.
            SullRet = True
        Catch Ex As Exception
            ' The log line records the declaring class name and method name, both read through
            ' reflection, along with the exception message and the current HTTP request's RawUrl.
            ' The exception object itself is also passed to SaveTextToFile.
            m_AppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            ' Undoes every insert made through oraTrans since BeginTransaction. If one table's
            ' seed failed, the tables seeded earlier in this call are left empty again as well.
            oraTrans.Rollback()
            SullRet = False
        Finally
            ' Runs on both the success and failure paths. Disposing the connection also closes it
            ' when the Catch path left it open.
            cmdGen.Dispose()
            oraConn.Dispose()
        End Try
        ' Callers see True or False here. Exceptions from Open and BeginTransaction are the only
        ' ones that escape, since those two calls sit outside the Try.
        Return SullRet
    End Function

End Class
