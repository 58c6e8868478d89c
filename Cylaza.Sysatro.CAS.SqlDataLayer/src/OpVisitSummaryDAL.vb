' Stores and reads outpatient visit summaries whose fields are defined per department by rows of
' OPVISITSUMTEMPLATE, where each template row names a real column of OPVISITSUMMARY that the
' template methods add, rename or drop with DDL. Every public method opens its own OleDb
' connection from AppSettings, builds Oracle SQL text, and binds values through AddParam, whose
' positional "?" placeholders must be added in the same order they appear in the text. The save
' methods first find or create the summary header row for a patient, visit and doctor. They then
' write field values, or replace the linked lab and radiology rows, under that header's serial
' inside one transaction. On any exception the public methods log through
' AppSettings.SaveTextToFile and return Nothing, False or the current flag instead of throwing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Web
Imports System.Text.RegularExpressions


Public Class OpVisitSummaryDAL
    ''' <summary>
    ''' Returns the active template rows (OTC_STATUS = 'Y') for one department ordered by
    ''' OTN_SORTORDER, with OTN_SLNO exposed as SlNo and a readable control label in CntrlDesc.
    ''' Returns an empty table when the department has no active rows and Nothing after a logged
    ''' failure.
    ''' </summary>
    Public Function GetOpSumTemp(ByVal DpCode As String, Optional ByVal _sFilter As String = "", Optional ByVal type As String = "", Optional Predesc As String = "") As DataTable
        Dim styConString As New AppSettings
        Dim _dt As DataTable
        ' In this method oleObj holds the command and oleCmd the connection; the command is bound
        ' to the connection once it is open.
        Dim oleObj As New OleDb.OleDbCommand
        Dim oleCmd As New OleDb.OleDbConnection
        Dim sql As String = ""
        _dt = New DataTable
        Try
            oleCmd.ConnectionString = styConString.GetConnectionString()
            oleCmd.Open()
            oleObj.Connection = oleCmd

            sql = " SELECT OTN_SLNO AS SlNo, "
            sql = sql & "         OTC_DESC, "
            sql = sql & "         OTC_STATUS, "
            sql = sql & "         OTC_DBCOLUMNNAME, "
            sql = sql & "         OTD_EDDATE, "
            sql = sql & "         OTC_DISPLAYDESC, "
            sql = sql & "         US_CODE, "
            sql = sql & "         OTN_SORTORDER,"
            sql = sql & "         OTC_TEXTTYPE,"
            sql = sql & "         OTC_CTRLTYPE,"
            ' Oracle DECODE maps the control code to a label: NM gives Number, DT gives Date
            ' Selection, NT gives Normal Text, and any other code, including null, falls through
            ' to Text Area.
            sql = sql & "        decode(OTC_CTRLTYPE,'NM','Number','DT','Date Selection','NT','Normal Text','Text Area') CntrlDesc "
            sql = sql & "    FROM OPVISITSUMTEMPLATE "
            sql = sql & "   WHERE OTC_STATUS = 'Y' and "
            sql = sql & "  DP_CODE = ? order by OTN_SORTORDER"
            ' The single "?" in the WHERE clause is bound to DpCode; OleDb matches parameters by
            ' position, not by name.
            AddParam(oleObj, DpCode)

            oleObj.CommandText = sql

            ' Load copies the reader's schema and rows into _dt, and the Using block closes the
            ' reader before the connection is closed.
            Using oleRead As OleDbDataReader = oleObj.ExecuteReader()
                _dt.Load(oleRead)
            End Using
            oleCmd.Close()
            Return _dt

        Catch ex As Exception
            With styConString
                ' The logged message includes HttpContext.Current.Request.RawUrl, so this logging
                ' expects to run inside an HTTP request.
                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            ' Callers must treat Nothing as failure, which is distinct from an empty table meaning
            ' no matching rows.
            Return Nothing
        Finally
            ' Finally runs on both paths, so the command and connection are disposed even after
            ' the Return statements.
            oleObj.Dispose()
            oleCmd.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns every OPVISITSUMMARY row for a patient and visit, optionally narrowed to one doctor,
    ''' newest serial (OSN_SLNO) first. SELECT * means the result also carries each template-defined
    ''' column added by SaveEditVisitSummTemp, so its column set changes as templates change.
    ''' </summary>
    Public Function GetOpvisitSummary(ByVal _Ptno As String, ByVal _Vscslno As String, Optional ByVal _Docode As String = "") As DataTable
        Dim styConString As New AppSettings
        Dim _dt As DataTable
        Dim oleObj As New OleDb.OleDbCommand
        Dim oleCmd As New OleDb.OleDbConnection
        Dim sql As String = ""
        _dt = New DataTable
        Try
            oleCmd.ConnectionString = styConString.GetConnectionString()
            oleCmd.Open()
            oleObj.Connection = oleCmd

            sql = "  SELECT * "
            sql = sql & "    FROM   OPVISITSUMMARY "
            sql = sql & "   WHERE     "
            sql = sql & " PT_NO= ?"
            ' Placeholders are bound in text order: patient number first, then visit serial.
            AddParam(oleObj, _Ptno)
            sql = sql & " and  VSC_SLNO =?"
            AddParam(oleObj, _Vscslno)

            ' An empty doctor code leaves this filter off, so rows from every doctor on that visit
            ' are returned.
            If _Docode <> "" Then
                sql = sql & " and DO_CODE =? "
                AddParam(oleObj, _Docode)
            End If
            sql = sql & " ORDER BY OSN_SLNO DESC "


            oleObj.CommandText = sql

            Using oleRead As OleDbDataReader = oleObj.ExecuteReader()
                _dt.Load(oleRead)
            End Using
            oleCmd.Close()
            Return _dt

        Catch ex As Exception
            With styConString
                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return Nothing
        Finally
            oleObj.Dispose()
            oleCmd.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Saves the field values of one visit summary in a single transaction. Each DTO names a
    ''' template column and carries either a date or a text value. The header row for patient, visit
    ''' and doctor is reused if it exists; otherwise it is created with the next serial and the
    ''' values are written into it. Returns True after commit, False after rollback and logging.
    ''' </summary>
    Public Function SaveEditOpVisitSummary(_OpSummListDto As List(Of OpVisitSummaryDTO), ByVal _Ptno As String, ByVal _Vscslno As String, ByVal _Docode As String) As Boolean
        Dim styConString As New AppSettings
        Dim _dt As DataTable
        Dim oleObj As New OleDb.OleDbCommand
        Dim oleCmd As New OleDb.OleDbConnection
        Dim Sql As String = ""
        Dim oleTrans As OleDb.OleDbTransaction
        Dim _slNo As Long
        Dim _recordexist As Boolean
        _dt = New DataTable
        _slNo = 0
        _recordexist = False
        Try
            oleCmd.ConnectionString = styConString.GetConnectionString()
            oleCmd.Open()
            oleObj.Connection = oleCmd
            ' All later statements run on this transaction, so the header insert and every column
            ' update commit or roll back together.
            oleTrans = oleCmd.BeginTransaction
            oleObj.Transaction = oleTrans


            ' Looks up an existing header for the same patient, visit and doctor; its OSN_SLNO
            ' becomes the target of the updates below.
            Sql = "Select OSN_SLNO from OPVISITSUMMARY where pt_no=? and vsc_slno=? and do_code=?"
            AddParam(oleObj, _Ptno)
            AddParam(oleObj, _Vscslno)
            AddParam(oleObj, _Docode)

            oleObj.CommandText = Sql
            Using oldr As OleDbDataReader = oleObj.ExecuteReader()
                If oldr.HasRows Then
                    _recordexist = True
                    ' If several rows match, the loop leaves _slNo at the last row read, and the
                    ' query imposes no order on them.
                    While oldr.Read()
                        _slNo = oldr.GetValue(0)
                    End While
                End If
            End Using
            ' A header is created only when the lookup found none.
            If _recordexist = False Then

                ' Clears the three lookup parameters so they are not bound to the lock statement
                ' or to the serial query.
                oleObj.Parameters.Clear()
                ' The exclusive table lock holds until this transaction commits or rolls back, so
                ' two sessions creating headers at the same time cannot both read the same MAX
                ' value below.
                Sql = " lock table OPVISITSUMMARY in exclusive mode"
                oleObj.CommandText = Sql
                oleObj.ExecuteNonQuery()

                ' The next serial is the table-wide maximum plus one: with a maximum of 41 the new
                ' header gets 42, and on an empty table NVL turns the null MAX into 0, so the
                ' first header gets 1.
                Sql = " select nvl(max(OSN_SLNO),0) + 1  as OSSlNo from OPVISITSUMMARY where 1=1"


                oleObj.Parameters.Clear()
                oleObj.CommandText = Sql
                _slNo = oleObj.ExecuteScalar()
                ' The new serial is inlined into the text, while patient, visit, doctor and the
                ' session's UserCode are bound to the four placeholders in that order; OSD_DATE
                ' takes the database time.
                Sql = " insert into OPVISITSUMMARY(OSN_SLNO, OSD_DATE, PT_NO, VSC_SLNO, DO_CODE,  US_CODE) "
                Sql = Sql & "values( " & _slNo & ", "
                Sql = Sql & "sysdate, "

                Sql = Sql & " ?, "
                AddParam(oleObj, _Ptno)
                Sql = Sql & " ?, "
                AddParam(oleObj, _Vscslno)
                Sql = Sql & " ?,"
                AddParam(oleObj, _Docode)
                Sql = Sql & " ?"
                AddParam(oleObj, HttpContext.Current.Session("UserCode"))

                Sql = Sql & ") "

                oleObj.CommandText = Sql
                oleObj.ExecuteNonQuery()


                ' Each DTO becomes one UPDATE of the header row just inserted. CheckColumnName
                ' throws for a name that is not a plain identifier, which sends control to the
                ' rollback in the Catch.
                For Each dto As OpVisitSummaryDTO In _OpSummListDto
                    With dto
                        Sql = ""
                        oleObj.Parameters.Clear()
                        ' Mode "D" writes the date as a literal in dd/MM/yyyy with the invariant
                        ' culture, so only the day is stored and the time part of OpVstSummDate is
                        ' dropped.
                        If .textmode = "D" Then

                            Sql = " update OPVISITSUMMARY set " & CheckColumnName(.ColumnName) & "= to_date('" & .OpVstSummDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') where OSN_SLNO='" & _slNo & "' "
                        ' Mode "N" and any other mode both bind OpVstSummText to the single
                        ' placeholder; in this new-header path they produce the same statement.
                        ElseIf .textmode = "N" Then
                            Sql = " update OPVISITSUMMARY set " & CheckColumnName(.ColumnName) & "=? where OSN_SLNO='" & _slNo & "' "
                            AddParam(oleObj, .OpVstSummText)
                        Else
                            Sql = " update OPVISITSUMMARY set " & CheckColumnName(.ColumnName) & "=? where OSN_SLNO='" & _slNo & "' "
                            AddParam(oleObj, .OpVstSummText)
                        End If



                        oleObj.CommandText = Sql
                        oleObj.ExecuteNonQuery()
                    End With
                Next
            Else

                ' Updates the existing header found by the lookup. These statements also match
                ' PT_NO, so the patient parameter is bound after any value parameter.
                For Each dto As OpVisitSummaryDTO In _OpSummListDto
                    With dto
                        oleObj.Parameters.Clear()

                        ' The date branch has only one placeholder, PT_NO, because the date itself
                        ' is inlined.
                        If .textmode = "D" Then
                            Sql = " update OPVISITSUMMARY set " & CheckColumnName(.ColumnName) & "= to_date('" & .OpVstSummDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') where  PT_NO=? and OSN_SLNO=" & _slNo & ""
                            AddParam(oleObj, _Ptno)
                        ElseIf .textmode = "N" Then
                            ' Bind order is the value, then the patient number.
                            Sql = " update OPVISITSUMMARY set " & CheckColumnName(.ColumnName) & "=? where PT_NO=? and OSN_SLNO='" & _slNo & "' "
                            AddParam(oleObj, .OpVstSummText)
                            AddParam(oleObj, _Ptno)
                        Else
                            ' Only this branch also stamps OSD_EDDATE and US_CODE; the "D" and "N"
                            ' branches leave the edit time and user as they were. Bind order is
                            ' value, UserCode, then patient number, matching the three
                            ' placeholders left to right.
                            Sql = " update OPVISITSUMMARY set " & CheckColumnName(.ColumnName) & "=? , "
                            AddParam(oleObj, .OpVstSummText)
                            Sql = Sql & "OSD_EDDATE=sysdate,"
                            Sql = Sql & "US_CODE=? "
                            AddParam(oleObj, HttpContext.Current.Session("UserCode"))
                            Sql = Sql & " where PT_NO=? and OSN_SLNO=" & _slNo & ""
                            AddParam(oleObj, _Ptno)
                        End If

                        oleObj.CommandText = Sql
                        oleObj.ExecuteNonQuery()
                    End With
                Next
            End If


            ' Commit happens only after every DTO update has succeeded; with an empty list it
            ' still commits the header insert, if one was made.
            oleTrans.Commit()

            oleCmd.Close()
            Return True
        Catch ex As Exception
            ' oleTrans is still Nothing if the failure came before BeginTransaction, such as a
            ' failed Open, so the rollback is skipped in that case.
            If oleTrans IsNot Nothing Then oleTrans.Rollback()
            With styConString
                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return False
        Finally
            oleObj.Dispose()
            oleCmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the patient's checked and entered lab results and radiology scans within a date range
    ''' as one table and marks which ones are already attached to a visit summary. Each row has
    ''' TestType LAB or RADIOLOGY, and SavedPdcode is non-null only when a matching saved row exists
    ''' in OPVSTSUMINVGSTLAB or OPVSTSUMINVGSTRAD.
    ''' </summary>
    Public Function GetInvestigationList(ByVal Ptno As String, Optional ByVal fromDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing, Optional ByVal DoCode As String = "") As DataTable
        Dim styConnstring As New AppSettings
        Dim _dt As New DataTable()
        Dim oleComm As New OleDb.OleDbCommand
        Dim oleConn As New OleDb.OleDbConnection
        Dim _strClinicalUser = "", Sql As String
        Try
            ' The clinical user value is prepended directly to the pharmacysettings table name in
            ' the description lookups below.
            _strClinicalUser = styConnstring.GetClinicalUser()
            oleConn.ConnectionString = styConnstring.GetConnectionString()
            oleConn.Open()
            oleComm.Connection = oleConn

            Sql = "select testresult.bmd_coll,testresult.bmc_slno,testresult.bmc_cnt,testresult.pd_code,testresult.TSC_PDCODESUB,  "
            Sql = Sql & " testresult.TGN_NO,b.PDC_REPTYPE, b.PG_CODE , prodescription.PG_CODE  PG_CODE_TestGroup , b.pdn_order,c.pgc_desc ,d.pgc_desc PGC_DESC_TESTGROUP, "
            Sql = Sql & " e.TSC_PDCODESUB SavedPdcode, 'LAB' TestType,  "

            ' Comparing a String with Nothing in Visual Basic treats Nothing as an empty string,
            ' so this branch runs for any non-empty doctor code.
            If DoCode <> Nothing Then
                ' The subquery reads the doctor's PSC_SHOWCPTDESC for the session's HOCODE. 'Y'
                ' selects the CPT description, while 'N', a null setting or no settings row all
                ' fall through to the ordinary description.
                Sql = Sql & " DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & _strClinicalUser & "pharmacysettings WHERE do_code=?"
                AddParam(oleComm, DoCode)
                Sql = Sql & " AND PHC_MHCODE =?),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc) pdc_desc,"
                AddParam(oleComm, HttpContext.Current.Session("HOCODE"))
            Else
                Sql = Sql & "   prodescription.pdc_desc,"
            End If


            ' Each DECODE adds its own pair of placeholders, doctor code then HOCODE. With a
            ' doctor code, each half of the union binds five values and the total reaches ten;
            ' without one, only the two patient numbers are bound.
            If DoCode <> Nothing Then
                Sql = Sql & " DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & _strClinicalUser & "pharmacysettings WHERE do_code=?"
                AddParam(oleComm, DoCode)
                Sql = Sql & " AND PHC_MHCODE =?),'Y',b.pdc_cptdesc, b.pdc_desc ) subdesc"
                AddParam(oleComm, HttpContext.Current.Session("HOCODE"))
            Else
                Sql = Sql & "   b.pdc_desc subdesc"
            End If

            ' Comma joins link testresult to prodescription on the main code and to a second
            ' prodescription alias b on the sub-test code, and each of them to progroup for the
            ' group descriptions.
            Sql = Sql & " from testresult , prodescription, prodescription b,progroup c, progroup d,OPVSTSUMINVGSTLAB e  where "
            ' Only results with TSC_CHECKED of 'Y' or 'P' and TSC_ENTERED of 'Y' are listed.
            Sql = Sql & " testresult.TSC_CHECKED in ( 'Y','P') and testresult.tsc_entered = 'Y'  and pt_no=? "
            AddParam(oleComm, Ptno)
            Sql = Sql & " and testresult.pd_code=prodescription.pd_code  and testresult.tsc_pdcodesub = b.pd_code and b.PG_CODE=c.PG_CODE   and prodescription.PG_CODE=d.PG_CODE"

            ' The (+) marks make OPVSTSUMINVGSTLAB the optional side of an Oracle outer join, so
            ' results not yet saved still appear, with a null SavedPdcode.
            Sql = Sql & " and e.bmc_slno(+) =testresult.bmc_slno and E.BMC_CNT(+)=testresult.bmc_cnt and e.TSC_PDCODESUB(+)=testresult.TSC_PDCODESUB "

            ' The range runs from 00:00:00 on fromDate to 23:59:59 on ToDate, so both end days are
            ' included in full; omitted arguments default to the minimum Date value.
            Sql = Sql & " AND testresult.bmd_coll between  to_date('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
            Sql = Sql & " to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' UNION ALL keeps duplicates. The radiology select must supply the same number of
            ' columns in the same order, which is why it fills TGN_NO with 0 and PDC_REPTYPE with
            ' an empty string.
            Sql = Sql & " UNION ALL "

            Sql = Sql & "SELECT scanresult.SCAN_DATE bmd_coll,scanresult.bmc_slno,scanresult.bmc_cnt,scanresult.PD_CODE , scanresult.TSC_PDCODESUB,"
            Sql = Sql & "0 TGN_NO,'' PDC_REPTYPE,PROGROUP.PG_CODE PG_CODE,PROGROUP.PG_CODE PG_CODE_TestGroup,prodescription.Pdn_order, PROGROUP.PGC_DESC,PROGROUP.pgc_desc PGC_DESC_TESTGROUP, "
            Sql = Sql & "e.PD_CODE SavedPdcode,'RADIOLOGY' TestType,"

            If DoCode <> Nothing Then
                Sql = Sql & " DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & _strClinicalUser & "pharmacysettings WHERE do_code=?"
                AddParam(oleComm, DoCode)
                Sql = Sql & " AND PHC_MHCODE =?),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc) pdc_desc,"
                AddParam(oleComm, HttpContext.Current.Session("HOCODE"))
            Else
                Sql = Sql & "   prodescription.pdc_desc,"
            End If


            If DoCode <> Nothing Then
                Sql = Sql & " DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & _strClinicalUser & "pharmacysettings WHERE do_code=?"
                AddParam(oleComm, DoCode)
                Sql = Sql & " AND PHC_MHCODE =?),'Y',prodescription.pdc_cptdesc, prodescription.pdc_desc ) subdesc"
                AddParam(oleComm, HttpContext.Current.Session("HOCODE"))
            Else
                Sql = Sql & "   prodescription.pdc_desc subdesc"
            End If

            ' Radiology rows use a single prodescription and progroup, so the main and test-group
            ' columns both come from the same group.
            Sql = Sql & " From scanresult, PRODESCRIPTION, PROGROUP,OPVSTSUMINVGSTRAD e "
            Sql = Sql & " Where scanresult.PD_CODE = PRODESCRIPTION.PD_CODE AND PRODESCRIPTION.PG_CODE=PROGROUP.PG_CODE "
            ' Only scans without a sub-code (TSC_PDCODESUB is null) that are both checked and
            ' entered are listed.
            Sql = Sql & " AND SCANRESULT.TSC_PDCODESUB is null AND scanresult.SCAN_CHECKED= 'Y' AND scanresult.SCAN_ENTERED = 'Y' "
            Sql = Sql & " AND scanresult.pt_no=? "
            AddParam(oleComm, Ptno)
            ' Outer join to OPVSTSUMINVGSTRAD on serial and code, the radiology counterpart of the
            ' lab join above.
            Sql = Sql & " and e.bmc_slno(+) =scanresult.bmc_slno and e.PD_CODE(+)=scanresult.PD_CODE "
            Sql = Sql & "AND scanresult.SCAN_DATE between  to_date('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
            Sql = Sql & "to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' This ORDER BY applies to the whole union and uses the column names of the first
            ' select.
            Sql = Sql & " order by bmd_coll, pdc_Desc"

            oleComm.CommandText = Sql
            Using oleRead As OleDbDataReader = oleComm.ExecuteReader()
                _dt.Load(oleRead)
            End Using
            oleConn.Close()
            Return _dt
        Catch ex As Exception
            With styConnstring
                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return Nothing
        Finally
            oleComm.Dispose()
            oleConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Replaces the set of investigations attached to a visit summary. It finds or creates the
    ''' header as SaveEditOpVisitSummary does, deletes every lab and radiology row under that
    ''' header's serial, and inserts one row per DTO, all in one transaction. Returns True after
    ''' commit and False after rollback and logging.
    ''' </summary>
    Public Function SaveVisitSumInvgst(_VisitSummInvgstDtoList As List(Of IPDischargeInvgstDto), ByVal _Ptno As String, ByVal _Vscslno As String, ByVal _Docode As String) As Boolean
        Dim styConString As New AppSettings
        Dim _dt As DataTable
        Dim oleObj As New OleDb.OleDbCommand
        Dim oleCmd As New OleDb.OleDbConnection
        Dim Sql As String = ""
        Dim oleTrans As OleDb.OleDbTransaction
        Dim _slNo As Long
        Dim _recordexist As Boolean
        _dt = New DataTable
        _slNo = 0
        _recordexist = False
        Try
            oleCmd.ConnectionString = styConString.GetConnectionString()
            oleCmd.Open()
            oleObj.Connection = oleCmd
            oleTrans = oleCmd.BeginTransaction
            oleObj.Transaction = oleTrans


            Sql = "Select OSN_SLNO from OPVISITSUMMARY where pt_no=? and vsc_slno=? and do_code=?"
            AddParam(oleObj, _Ptno)
            AddParam(oleObj, _Vscslno)
            AddParam(oleObj, _Docode)

            oleObj.CommandText = Sql
            Using oldr As OleDbDataReader = oleObj.ExecuteReader()
                If oldr.HasRows Then
                    _recordexist = True
                    While oldr.Read()
                        _slNo = oldr.GetValue(0)
                    End While
                End If
            End Using
            ' A header created here has no field values yet; SaveEditOpVisitSummary will later
            ' find and reuse it for the same patient, visit and doctor.
            If _recordexist = False Then

                oleObj.Parameters.Clear()
                Sql = " lock table OPVISITSUMMARY in exclusive mode"
                oleObj.CommandText = Sql
                oleObj.ExecuteNonQuery()

                Sql = " select nvl(max(OSN_SLNO),0) + 1  as OSSlNo from OPVISITSUMMARY where 1=1"


                oleObj.Parameters.Clear()
                oleObj.CommandText = Sql
                _slNo = oleObj.ExecuteScalar()
                Sql = " insert into OPVISITSUMMARY(OSN_SLNO, OSD_DATE, PT_NO, VSC_SLNO, DO_CODE,  US_CODE) "
                Sql = Sql & "values( " & _slNo & ", "
                Sql = Sql & "sysdate, "

                Sql = Sql & " ?, "
                AddParam(oleObj, _Ptno)
                Sql = Sql & " ?, "
                AddParam(oleObj, _Vscslno)
                Sql = Sql & " ?,"
                AddParam(oleObj, _Docode)
                Sql = Sql & " ?"
                AddParam(oleObj, HttpContext.Current.Session("UserCode"))

                Sql = Sql & ") "

                oleObj.CommandText = Sql
                oleObj.ExecuteNonQuery()


            End If

            ' Clearing both child tables first makes the list the complete new state: an item left
            ' out of the list is removed, and an empty list leaves no investigations attached.
            oleObj.Parameters.Clear()
            Sql = " delete from OPVSTSUMINVGSTLAB where OSN_SLNO = '" & _slNo & "'"
            oleObj.CommandText = Sql
            oleObj.ExecuteNonQuery()

            Sql = " delete from OPVSTSUMINVGSTRAD where OSN_SLNO = '" & _slNo & "'"
            oleObj.CommandText = Sql
            oleObj.ExecuteNonQuery()

            For Each _dto As IPDischargeInvgstDto In _VisitSummInvgstDtoList
                With _dto
                    ' LAB rows go to OPVSTSUMINVGSTLAB with the sub-test code, count, TGN_NO and
                    ' report type; RADIOLOGY rows go to OPVSTSUMINVGSTRAD without them.
                    If .TestType = "LAB" Then
                        oleObj.Parameters.Clear()
                        Sql = "insert into OPVSTSUMINVGSTLAB(OSN_SLNO, BMC_SLNO, BMC_CNT, PD_CODE, TSC_PDCODESUB ,TGN_NO, PDC_REPTYPE, PGC_DESC, PG_CODE,EDT_DATE,US_CODE,PGC_DESC_TESTGROUP,"
                        Sql = Sql & "PG_CODE_TESTGROUP,BMD_COLL,PDN_ORDER,MH_CODE) values( "
                        ' The serial, TGN_NO and PDN_ORDER are inlined as text. The other eleven
                        ' values are bound in placeholder order: BMC_SLNO, BMC_CNT, PD_CODE,
                        ' TSC_PDCODESUB, PDC_REPTYPE, PGC_DESC, PG_CODE, UserCode, the two
                        ' test-group values and HoCode.
                        Sql = Sql & "" & _slNo & ",?,?,?,?,"
                        AddParam(oleObj, .BMC_SLNO)
                        AddParam(oleObj, .BMC_CNT)
                        AddParam(oleObj, .PD_CODE)
                        AddParam(oleObj, .TSC_PDCODESUB)
                        Sql = Sql & "" & .TGN_NO & ",?,?,?,sysdate,?,"
                        AddParam(oleObj, .PDC_REPTYPE)
                        AddParam(oleObj, .PGC_DESC)
                        AddParam(oleObj, .PG_CODE)
                        AddParam(oleObj, HttpContext.Current.Session("UserCode"))
                        ' BMD_COLL keeps its time here, formatted as 24-hour dd/MM/yyyy HH:mm:ss
                        ' and parsed back with the matching Oracle mask.
                        Sql = Sql & " ?,?,to_date('" & .BMD_COLL.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                        AddParam(oleObj, .PGC_DESC_TESTGROUP)
                        AddParam(oleObj, .PG_CODE_TESTGROUP)
                        Sql = Sql & " " & .PDN_ORDER & ",?)"
                        AddParam(oleObj, HttpContext.Current.Session("HoCode"))
                    ElseIf .TestType = "RADIOLOGY" Then
                        oleObj.Parameters.Clear()
                        ' Radiology rows store BMD_COLL in SCAN_DATE and bind eight values in
                        ' order: BMC_SLNO, PD_CODE, PGC_DESC, PG_CODE, UserCode, the two
                        ' test-group values and HoCode.
                        Sql = "insert into OPVSTSUMINVGSTRAD(OSN_SLNO, BMC_SLNO, PD_CODE, PGC_DESC, PG_CODE,EDT_DATE,US_CODE,PGC_DESC_TESTGROUP,"
                        Sql = Sql & "PG_CODE_TESTGROUP,SCAN_DATE,PDN_ORDER,MH_CODE) values( "
                        Sql = Sql & "" & _slNo & ",?,?,"
                        AddParam(oleObj, .BMC_SLNO)
                        AddParam(oleObj, .PD_CODE)
                        Sql = Sql & "?,?,sysdate,?,"
                        AddParam(oleObj, .PGC_DESC)
                        AddParam(oleObj, .PG_CODE)
                        AddParam(oleObj, HttpContext.Current.Session("UserCode"))
                        Sql = Sql & " ?,?,to_date('" & .BMD_COLL.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                        AddParam(oleObj, .PGC_DESC_TESTGROUP)
                        AddParam(oleObj, .PG_CODE_TESTGROUP)
                        Sql = Sql & " " & .PDN_ORDER & ",?)"
                        AddParam(oleObj, HttpContext.Current.Session("HoCode"))
                    Else
                        ' Any other TestType skips the execute below, so such items are dropped
                        ' without error.
                        Continue For
                    End If
                End With
                oleObj.CommandText = Sql
                oleObj.ExecuteNonQuery()

            Next
            ' Deletes and inserts commit together; a failure in any insert rolls back the deletes
            ' too, so the previous set stays in place.
            oleTrans.Commit()

            oleCmd.Close()
            Return True
        Catch ex As Exception
            If oleTrans IsNot Nothing Then oleTrans.Rollback()
            With styConString
                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return False
        Finally
            oleObj.Dispose()
            oleCmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads a single value by building "select field from table" with an optional WHERE and
    ''' returning the first column of the first row. The field list, table and condition go into the
    ''' SQL text as given, so they must already be valid SQL fragments. With _ClncUser "Y" the
    ''' clinical user value is prepended to the table name; any other value uses the table as
    ''' passed. Returns Nothing when no row matches or after a logged failure.
    ''' </summary>
    Public Function GetSpField(ByVal _strField As String, ByVal _strTable As String, Optional ByVal _strCondition As String = "", Optional ByVal _ClncUser As String = "N") As String
        Dim styConstring As New AppSettings
        Dim oleConn As New OleDb.OleDbConnection
        Dim oleComm As New OleDb.OleDbCommand
        Dim _strClinicalUser As String = ""
        Dim strSql As String = ""
        Dim _strData As String = ""
        Try
            oleConn.ConnectionString = styConstring.GetConnectionString()
            oleConn.Open()
            If _ClncUser = "Y" Then
                _strClinicalUser = styConstring.GetClinicalUser()
            End If
            oleComm.Connection = oleConn
            strSql = "select "
            strSql = strSql & _strField
            strSql = strSql & " from "
            If _ClncUser = "Y" Then
                strSql = strSql & _strClinicalUser & _strTable
            Else
                strSql = strSql & _strTable
            End If

            ' An empty or Nothing condition selects from the whole table, and ExecuteScalar then
            ' takes whichever row comes back first.
            If Not String.IsNullOrEmpty(_strCondition) Then
                strSql = strSql & " where " & _strCondition
            End If

            oleComm.CommandText = strSql
            _strData = oleComm.ExecuteScalar()

            Return _strData
        Catch ex As Exception
            With styConstring
                .SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return Nothing
        Finally
            oleComm.Dispose()
            oleConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when any template row in any department already uses this column name. The
    ''' check spans all departments because every template column lives in the one OPVISITSUMMARY
    ''' table. Returns False both when no row matches and after a logged failure.
    ''' </summary>
    Public Function SearchColumnExist(ByVal _ColumnName As String) As Boolean
        Dim styConstring As New AppSettings
        Dim oleConn As New OleDb.OleDbConnection
        Dim oleComm As New OleDb.OleDbCommand
        Dim sql As String = ""
        Dim _flgExist As Boolean = False
        Try
            oleConn.ConnectionString = styConstring.GetConnectionString()
            oleConn.Open()
            oleComm.Connection = oleConn

            ' The name is compared exactly as passed, without trimming.
            sql = " select *  from   OPVISITSUMTEMPLATE where OTC_DBCOLUMNNAME=?"
            AddParam(oleComm, _ColumnName)


            oleComm.CommandText = sql
            Using oleRead As OleDbDataReader = oleComm.ExecuteReader()
                If oleRead.HasRows Then
                    _flgExist = True
                End If
            End Using

            Return _flgExist

        Catch ex As Exception
            With styConstring
                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return _flgExist
        Finally
            oleComm.Dispose()
            oleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Creates or edits one template field. An OtnSlno of 0 means a new field: it takes the next
    ''' serial within the department, adds a matching physical column to OPVISITSUMMARY and inserts
    ''' the template row. Any other value edits the row with that serial, renaming the physical
    ''' column first when the name has changed.
    ''' </summary>
    Public Function SaveEditVisitSummTemp(_OpvstSumDto As OpVisitSummTempDto) As Boolean
        Dim styConString As New AppSettings
        Dim _Dt As DataTable
        Dim oleComm As New OleDb.OleDbCommand
        Dim oleConn As New OleDb.OleDbConnection
        Dim oleTrans As OleDb.OleDbTransaction
        Dim strSql As String = ""
        Dim _slno As Integer = 0
        Dim _CoaNo As Integer = 0
        _Dt = New DataTable
        Try
            oleConn.ConnectionString = styConString.GetConnectionString()
            oleConn.Open()
            oleComm.Connection = oleConn
            oleTrans = oleConn.BeginTransaction
            oleComm.Transaction = oleTrans
            With _OpvstSumDto
                If .OtnSlno = 0 Then

                    ' The serial is per department: a department whose highest OTN_SLNO is 7 gets
                    ' 8, and a department with no rows gets 1.
                    strSql = " SELECT nvl(max(OTN_SLNO),0)+1 AS SlNo"
                    strSql = strSql & "  FROM  OPVISITSUMTEMPLATE where dp_code=? "
                    AddParam(oleComm, .DpCode)


                    oleComm.CommandText = strSql
                    _slno = oleComm.ExecuteScalar()

                    oleComm.Parameters.Clear()
                    ' The control type fixes the column's SQL type: NT gives varchar2(50), DT
                    ' gives Date, NM gives Number(10), and anything else gives varchar2(4000).
                    If .CntrlType = "NT" Then
                        strSql = "  alter table  OPVISITSUMMARY add (" & CheckColumnName(.ClmnName) & " varchar2(50))"
                    ElseIf .CntrlType = "DT" Then
                        strSql = "  alter table  OPVISITSUMMARY add (" & CheckColumnName(.ClmnName) & " Date)"
                    ElseIf .CntrlType = "NM" Then
                        strSql = "  alter table  OPVISITSUMMARY add (" & CheckColumnName(.ClmnName) & " Number(10))"
                    Else
                        strSql = "  alter table  OPVISITSUMMARY add (" & CheckColumnName(.ClmnName) & " varchar2(4000))"
                    End If

                    oleComm.CommandText = strSql
                    oleComm.ExecuteNonQuery()
                    oleComm.Parameters.Clear()
                    strSql = "Insert into OPVISITSUMTEMPLATE (OTN_SLNO,DP_CODE,OTC_DESC,OTC_DBCOLUMNNAME,OTC_DISPLAYDESC,OTC_STATUS,"
                    strSql = strSql & "OTD_EDDATE,US_CODE,OTN_SORTORDER,OTC_CTRLTYPE,OTC_TEXTTYPE)"
                    ' Text values are inlined with single quotes doubled, so Patient's history is
                    ' written as 'Patient''s history'. The column name is stored trimmed, the same
                    ' form CheckColumnName returns for the DDL.
                    strSql = strSql & "values (" & _slno & ",?,'" & .Description.Trim.Replace("'", "''") & "' ,"
                    AddParam(oleComm, .DpCode)
                    strSql = strSql & "'" & .ClmnName.Trim.Replace("'", "''") & "',"
                    strSql = strSql & "'" & .DisplayDesc.Trim.Replace("'", "''") & "',"
                    ' Bind order is DpCode, UserCode, CntrlType, TextType; the serial and
                    ' SortOrder are inlined.
                    strSql = strSql & "'Y',sysdate,?," & .SortOrder & ","
                    AddParam(oleComm, System.Web.HttpContext.Current.Session("UserCode"))
                    strSql = strSql & "?,?)"
                    AddParam(oleComm, .CntrlType)
                    AddParam(oleComm, .TextType)

                    oleComm.CommandText = strSql
                    oleComm.ExecuteNonQuery()
                Else
                    If .OldClmnName <> .ClmnName Then
                        oleComm.Parameters.Clear()
                        ' Renaming the physical column keeps the values already saved under the
                        ' old name; the template row below is then pointed at the new name.
                        strSql = "alter table OPVISITSUMMARY rename column " & CheckColumnName(.OldClmnName) & " TO " & CheckColumnName(.ClmnName)
                        oleComm.CommandText = strSql
                        oleComm.ExecuteNonQuery()
                    End If
                    strSql = " update OPVISITSUMTEMPLATE set "
                    strSql = strSql & " OTC_DESC='" & .Description.Trim.Replace("'", "''") & "' ,"
                    strSql = strSql & " OTC_DISPLAYDESC='" & .DisplayDesc.Trim.Replace("'", "''") & "',"

                    If .OldClmnName <> .ClmnName Then
                        strSql = strSql & " OTC_DBCOLUMNNAME='" & .ClmnName.Trim.Replace("'", "''") & "',"
                    End If
                    strSql = strSql & " OTN_SORTORDER=" & .SortOrder & ","
                    ' Bind order is UserCode, CntrlType, TextType, then DpCode in the WHERE;
                    ' SortOrder and OtnSlno are inlined.
                    strSql = strSql & " US_CODE=?,"
                    AddParam(oleComm, System.Web.HttpContext.Current.Session("UserCode"))
                    strSql = strSql & " OTD_EDDATE=sysdate,"
                    strSql = strSql & " OTC_CTRLTYPE=?,"
                    AddParam(oleComm, .CntrlType)
                    strSql = strSql & " OTC_TEXTTYPE=? "
                    AddParam(oleComm, .TextType)
                    strSql = strSql & " Where  DP_CODE=? and  OTN_SLNO =" & .OtnSlno & " "
                    AddParam(oleComm, .DpCode)

                    oleComm.CommandText = strSql
                    oleComm.ExecuteNonQuery()
                End If
            End With
            oleTrans.Commit()
            oleConn.Close()
            Return True
        Catch ex As Exception
            If oleTrans IsNot Nothing Then oleTrans.Rollback()
            With styConString
                .SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return False
        Finally
            oleComm.Dispose()
            oleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one template field of a department. When no other department's template uses the
    ''' same column name, it also drops that column from OPVISITSUMMARY. Returns True after commit
    ''' and False after rollback and logging.
    ''' </summary>
    Public Function DeleteVisitSumTemp(_OtnSlno As String, _dpcode As String) As Boolean
        Dim styConString As New AppSettings
        Dim oleComm As New OleDb.OleDbCommand
        Dim oleConn As New OleDb.OleDbConnection
        Dim oleTrans As OleDb.OleDbTransaction
        Dim strSql As String = ""
        Dim _ColumnName As String = ""
        Try
            oleConn.ConnectionString = styConString.GetConnectionString()
            oleConn.Open()
            oleComm.Connection = oleConn
            oleTrans = oleConn.BeginTransaction
            oleComm.Transaction = oleTrans

            strSql = " SELECT OTC_DBCOLUMNNAME "
            strSql = strSql & "  FROM OPVISITSUMTEMPLATE "
            strSql = strSql & " Where  DP_CODE=? and  OTN_SLNO =? "
            AddParam(oleComm, _dpcode)
            AddParam(oleComm, _OtnSlno)
            oleComm.CommandText = strSql
            _ColumnName = oleComm.ExecuteScalar()

            oleComm.Parameters.Clear()
            ' Several departments can point at one column, for example after CopyDepTemplate. If
            ' departments A and B both use a column, deleting A's field finds a count of 1 and
            ' keeps the column; deleting the last user finds 0 and drops the column along with its
            ' stored values.
            strSql = " SELECT count(*) FROM OPVISITSUMTEMPLATE Where OTC_DBCOLUMNNAME=? and DP_CODE<>? "
            AddParam(oleComm, _ColumnName)
            AddParam(oleComm, _dpcode)
            oleComm.CommandText = strSql
            If Convert.ToInt32(oleComm.ExecuteScalar()) = 0 Then
                oleComm.Parameters.Clear()
                ' If no template row matched, _ColumnName is Nothing, the count above is 0, and
                ' Trim throws, so the method rolls back and returns False.
                strSql = "alter table  OPVISITSUMMARY drop column " & _ColumnName.Trim
                oleComm.CommandText = strSql
                oleComm.ExecuteNonQuery()
            End If
            oleComm.Parameters.Clear()

            ' The template row is deleted after any column drop, within the same transaction.
            strSql = " delete from"
            strSql = strSql & "  OPVISITSUMTEMPLATE "
            strSql = strSql & " Where  DP_CODE=? and  OTN_SLNO =? "
            AddParam(oleComm, _dpcode)
            AddParam(oleComm, _OtnSlno)
            oleComm.CommandText = strSql
            oleComm.ExecuteNonQuery()

            oleTrans.Commit()
            oleConn.Close()
            Return True
        Catch ex As Exception
            If oleTrans IsNot Nothing Then oleTrans.Rollback()
            With styConString
                .SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return False
        Finally
            oleComm.Dispose()
            oleConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Copies every template row of one department to another in a single INSERT ... SELECT. It
    ''' keeps OTN_SLNO, column name, descriptions, status, sort order and types, and stamps the
    ''' current user and time. No physical column is added because the copies point at columns that
    ''' already exist. Returns True even when the source department has no rows.
    ''' </summary>
    Public Function CopyDepTemplate(_FromDpcode As String, _ToDpcode As String) As Boolean
        Dim styConString As New AppSettings
        Dim oleComm As New OleDb.OleDbCommand
        Dim oleConn As New OleDb.OleDbConnection
        Dim strSql As String = ""
        Dim _ColumnName As String = ""
        Try
            oleConn.ConnectionString = styConString.GetConnectionString()
            oleConn.Open()
            oleComm.Connection = oleConn
            strSql = strSql & "INSERT INTO OPVISITSUMTEMPLATE "
            strSql = strSql & " ("
            strSql = strSql & "   OTN_SLNO,"
            strSql = strSql & "   DP_CODE,"
            strSql = strSql & "   OTC_DESC,"
            strSql = strSql & "  OTC_DBCOLUMNNAME,"
            strSql = strSql & "   OTC_DISPLAYDESC,"
            strSql = strSql & "  OTC_STATUS,"
            strSql = strSql & "  OTN_SORTORDER,"
            strSql = strSql & " OTC_CTRLTYPE,"
            strSql = strSql & " OTC_TEXTTYPE,"
            strSql = strSql & " US_CODE,"
            strSql = strSql & " OTD_EDDATE) "
            strSql = strSql & " select "
            strSql = strSql & " OTN_SLNO,"
            ' Placeholders bind by position: target department, UserCode, then the source
            ' department in the WHERE clause at the end.
            strSql = strSql & "?,"
            AddParam(oleComm, _ToDpcode)
            strSql = strSql & " OTC_DESC,"
            strSql = strSql & " OTC_DBCOLUMNNAME,"
            strSql = strSql & " OTC_DISPLAYDESC,"
            strSql = strSql & " OTC_STATUS,"
            strSql = strSql & " OTN_SORTORDER,"
            strSql = strSql & " OTC_CTRLTYPE,"
            strSql = strSql & " OTC_TEXTTYPE,"
            strSql = strSql & "?,"
            AddParam(oleComm, System.Web.HttpContext.Current.Session("UserCode"))
            strSql = strSql & " sysdate "
            strSql = strSql & " from  OPVISITSUMTEMPLATE Where DP_CODE=?"
            AddParam(oleComm, _FromDpcode)

            oleComm.CommandText = strSql
            oleComm.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            With styConString
                .SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return False
        Finally
            oleComm.Dispose()
            oleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the department already has at least one template row, active or not, and
    ''' False when it has none or after a logged failure.
    ''' </summary>
    Public Function SearchDepDataExist(ByVal _Dpcode As String) As Boolean
        Dim styConstring As New AppSettings
        Dim oleConn As New OleDb.OleDbConnection
        Dim oleComm As New OleDb.OleDbCommand
        Dim sql As String = ""
        Dim _flgExist As Boolean = False
        Try
            oleConn.ConnectionString = styConstring.GetConnectionString()
            oleConn.Open()
            oleComm.Connection = oleConn

            sql = " select *  from   OPVISITSUMTEMPLATE "
            sql = sql & " Where  DP_CODE=? "
            AddParam(oleComm, _Dpcode)

            oleComm.CommandText = sql
            ' Only HasRows is checked; no row is read.
            Using oleRead As OleDbDataReader = oleComm.ExecuteReader()
                If oleRead.HasRows Then
                    _flgExist = True
                End If
            End Using

            Return _flgExist

        Catch ex As Exception
            With styConstring
                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return _flgExist
        Finally
            oleComm.Dispose()
            oleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Appends a positional parameter. OleDb ignores the "?" name and binds by order, so every
    ''' caller must add values in the same order as the placeholders in its SQL text. A Nothing
    ''' value is sent as DBNull.Value, which SQL compares as null.
    ''' </summary>
    Private Shared Sub AddParam(ByVal oleComm As OleDb.OleDbCommand, ByVal value As Object)
        If value Is Nothing Then
            value = DBNull.Value
        End If
        oleComm.Parameters.AddWithValue("?", value)
    End Sub

    ''' <summary>
    ''' Returns the trimmed name only if it starts with a letter and continues with letters, digits,
    ''' underscore, dollar or hash. "Chief_Complaint " returns "Chief_Complaint", while "1abc", "a
    ''' b" or Nothing throw ArgumentException. Column names go into DDL and UPDATE text where
    ''' placeholders cannot be used, so this check is what keeps them plain identifiers.
    ''' </summary>
    Private Shared Function CheckColumnName(ByVal _ColumnName As String) As String
        If _ColumnName Is Nothing OrElse Not Regex.IsMatch(_ColumnName.Trim, "^[A-Za-z][A-Za-z0-9_$#]*$") Then
            Throw New ArgumentException("Invalid column name: " & _ColumnName)
        End If
        Return _ColumnName.Trim
    End Function

End Class
