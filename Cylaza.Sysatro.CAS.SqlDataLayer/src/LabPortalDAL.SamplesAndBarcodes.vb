' Reads and writes the lab portal's sample-collection and barcode-print records through OleDb,
' using the connection string from AppSettings. Every method opens its own connection, builds SQL
' text, and disposes the command and connection in Finally. Read methods return a DataTable, or
' Nothing after the failure has been written out by SaveTextToFile. Request and print-code lists
' arrive as one comma-separated string; the quotes are stripped and each piece is trimmed into an
' IN list. SaveBarCodeData returns a print code that GetBarcodeData and DeleteBarcodeData later
' take, and DeleteSampleNumber cancels collections and unlinks their test-status rows inside one
' transaction.
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class LabPortalDAL

    ''' <summary>
    ''' Returns the procedure lines of one or more requests that are not cancelled and not yet
    ''' marked, each joined to its sub-test, sample type, patient, doctor and optional referring
    ''' doctor. The status procedure runs for every request before the SELECT, so the LPTestStatus
    ''' rows joined in reflect its latest update. Passing sRejected = "Y" returns lines whose
    ''' collection was set to 'J'. Any other value returns lines whose collection is still 'N' or
    ''' that have no collection row yet.
    ''' </summary>
    Public Function GetPendingproceduresDetails(ByVal prslno As String, ByVal mhcode As String, ByVal rhcode As String, Optional ByVal sRejected As String = "") As DataTable

        Dim SVTMNASTR As String = ""
        Dim resultTable As New DataTable
        Dim configSetting As New AppSettings
        Dim dataConnection As New OleDb.OleDbConnection
        Dim oleCommand As New OleDb.OleDbCommand
        Dim classFunctions As New ClassDbFunctions

        Try

            dataConnection.ConnectionString = configSetting.GetConnectionString

            dataConnection.Open()

            oleCommand.Connection = dataConnection

            'update lptest status beforr getting data

            If prslno.IndexOf(",") >= 0 Then
                Dim test As String = prslno.Replace("'", "")
                Dim proslno() As String = test.Split(","c)
                Dim PrslDet As String

                For Each PrslDet In proslno
                    SVTMNASTR = "Begin PROC_LPTESTSTATUSUPDATION('" & PrslDet & "');End;"
                    oleCommand.CommandText = SVTMNASTR
                    oleCommand.ExecuteNonQuery()
                Next

            Else
                ' There is a single serial, so the procedure runs once.
                SVTMNASTR = "Begin PROC_LPTESTSTATUSUPDATION('" & prslno.Replace("'", "") & "');End;"
                oleCommand.CommandText = SVTMNASTR
                oleCommand.ExecuteNonQuery()
            End If

            ' ROW_NUMBER numbers the rows 1, 2, 3 in request-serial then item-serial order. The
            ' final ORDER BY Slno returns them in that same order, so Slno can serve as a display
            ' index.
            SVTMNASTR = " Select ROW_NUMBER() OVER (ORDER BY Patprocdreqdet.Pr_Slno,Patprocdreqdet.PRN_ITEMSLNO) Slno, promain.Pd_Code  Procedurecode,  "
            SVTMNASTR = SVTMNASTR & "  promain.Pdc_Desc  Main,prosub.Pdc_Desc Sub,LPTestStatus.TSC_PDCODESUB, Nvl(Patprocdreqdet.Prn_Qty,0) Units,   SAMPLETYPE.SMC_DESC Sample,LPTestStatus.SMC_SLNO,  "
            SVTMNASTR = SVTMNASTR & "  Nvl(promain.Pdn_Rate,0)Pdn_Rate,(Patprocdreqmst.Prd_Date) Prd_Date,promain.PDN_DURATION Duration,promain.PDN_DURTYPE Dur_Type,    "
            SVTMNASTR = SVTMNASTR & "  Patprocdreqdet.PRN_ITEMSLNO Itemslno,Patprocdreqmst.Pr_Slno  Promastslno,Patprocdreqmst.Pt_No,Patient.PTC_PTNAME PTC_NAME,  "
            SVTMNASTR = SVTMNASTR & "  Patprocdreqmst.Do_Code, Doctor.Doc_Name, promain.Pd_Code,RefDoctor.DO_CODE RefDocCode,RefDoctor.DOC_NAME RefDocName,   "
            SVTMNASTR = SVTMNASTR & "  (SELECT LABOUTLET FROM MULTIHOSPITAL WHERE MH_CODE=Patprocdreqmst.PRC_MHCODE) LABOUTLET,Patprocdreqdet.PRN_ITEMSLNO,LpTestStatus.SMC_SLNO "
            SVTMNASTR = SVTMNASTR & "  From Patprocdreqmst  ,Patprocdreqdet ,LPTestStatus ,Prodescription promain, prodescription prosub ,    "
            SVTMNASTR = SVTMNASTR & "  Doctor   ,RefDoctor ,Patient ,SAMPLETYPE, LPSampleCollection    "
            ' The request master must not be cancelled. GetPendingproceduresDetails relies on
            ' this, because SaveAcceptSample sets PRC_CANCEL to 'Y' once every line of a request
            ' is billed, and such requests then drop out here.
            SVTMNASTR = SVTMNASTR & "  Where Nvl( Patprocdreqmst.Prc_Cancel,'N')='N'       "
            ' This is an outer join, so a test with no collection row is still returned. NVL then
            ' turns its missing SMC_ACCEPTED into 'N', and the line counts as pending.
            SVTMNASTR = SVTMNASTR & "  And LPSampleCollection.smc_slno(+) = LPTestStatus.smc_slno   "
            ' 'J' selects rejected collections. Rows with 'Y' (accepted) never appear in either
            ' branch.
            If sRejected = "Y" Then
                SVTMNASTR = SVTMNASTR & " and  NVL(LPSAMPLECOLLECTION.SMC_ACCEPTED,'N') = 'J' "
            Else
                SVTMNASTR = SVTMNASTR & " and  NVL(LPSAMPLECOLLECTION.SMC_ACCEPTED,'N') = 'N' "
            End If

            SVTMNASTR = SVTMNASTR & "   And  LPTestStatus.TSC_PDCODESUB  = LPSampleCollection.SMC_TSCPDCODE(+)    "
            SVTMNASTR = SVTMNASTR & "  and Patprocdreqdet.Pr_Slno = Patprocdreqmst.Pr_Slno(+) and Patprocdreqmst.PT_NO = PATIENT.PT_NO   "
            SVTMNASTR = SVTMNASTR & "  and Patprocdreqdet.pr_slno=LPTestStatus.pr_slno and Patprocdreqdet.PRN_ITEMSLNO=LPTestStatus.PRN_ITEMSLNO "
            SVTMNASTR = SVTMNASTR & "  and  LPTestStatus.Pd_Code    =promain.Pd_Code  "
            SVTMNASTR = SVTMNASTR & "  and  LPTestStatus.TSC_PDCODESUB    =prosub.Pd_Code  "
            SVTMNASTR = SVTMNASTR & "  AND promain.SM_CODE = SAMPLETYPE.SM_CODE(+)   "
            SVTMNASTR = SVTMNASTR & "  and Doctor.Do_Code =Patprocdreqmst.Do_Code      "
            ' Pac_Mark 'N' keeps only lines not yet billed. For the IN list, the input "'P1', P2"
            ' loses its quotes, splits into "P1" and " P2", and after trimming becomes
            ' ('P1','P2').
            SVTMNASTR = SVTMNASTR & "  And Nvl(Patprocdreqdet.Pac_Mark,'N')='N' And Patprocdreqmst.Pr_Slno IN ('" & String.Join("','", Replace(prslno, "'", "").Split(","c).Select(Function(v) v.Trim).ToArray) & "')   "
            ' rhcode has its quotes doubled, so the literal stays one string. The referring doctor
            ' is outer joined, so requests without one keep empty RefDoc columns.
            SVTMNASTR = SVTMNASTR & "  And Patprocdreqmst.PRC_RHCODE ='" & Replace(rhcode, "'", "''") & "'  and  Patprocdreqmst.PRC_RFDOCODE = RefDoctor.DO_CODE(+)  order by Slno "

            oleCommand.CommandText = SVTMNASTR
            ' Load pulls every row into the table. The Using block closes the reader before the
            ' connection is closed.
            Using resultReader As OleDbDataReader = oleCommand.ExecuteReader

                resultTable.Load(resultReader)
            End Using

            dataConnection.Close()

            Return resultTable

        Catch ex As Exception

            ' The logged text carries the declaring type, the method name, the exception message
            ' and the requested URL. Callers must check the result for Nothing.
            configSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            ' Finally runs on both the success and the failure path. Disposing the connection also
            ' closes it when an exception skipped the explicit Close.
            oleCommand.Dispose()
            dataConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the collection rows for the given request serials that are not cancelled (SMC_CANCEL
    ''' null), with sample description, sub-test name, and the marked and dispatched flags. DISTINCT
    ''' removes duplicates produced by the joins. Sample type is outer joined, so a procedure with
    ''' no sample type keeps a blank SAMPLE. Rows are ordered by sample serial, then item serial.
    ''' </summary>
    Public Function GetSamples(ByVal prslno As String) As DataTable
        Dim SVTMNASTR As String = ""
        Dim resultTable As New DataTable
        Dim configSetting As New AppSettings
        Dim dataConnection As New OleDb.OleDbConnection
        Dim oleCommand As New OleDb.OleDbCommand
        Dim classFunctions As New ClassDbFunctions
        Try

            dataConnection.ConnectionString = configSetting.GetConnectionString

            dataConnection.Open()

            oleCommand.Connection = dataConnection
            ' The main procedure row (B) only supplies the sample type. The second description (d)
            ' gives the sub-test name that is shown as "sub".
            SVTMNASTR = "   Select distinct A.pr_slno,A.smc_slno,A.SMC_MARKED,A.SMC_DATE,C.SMC_DESC SAMPLE,A.PD_CODE,A.SMC_TSCPDCODE,PRN_ITEMSLNO,d.pdc_desc sub,A.SMC_DISPATCHED "
            SVTMNASTR = SVTMNASTR & "      from LPSampleCollection A,Prodescription B,SampleType C ,prodescription d "
            ' The list is built as in the pending-procedures query: quotes are removed, the string
            ' is split on commas, each piece is trimmed, and the pieces are quoted into an IN
            ' list.
            SVTMNASTR = SVTMNASTR & "     where A.pr_slno IN ('" & String.Join("','", Replace(prslno, "'", "").Split(","c).Select(Function(v) v.Trim).ToArray) & "') "
            SVTMNASTR = SVTMNASTR & "     and A.pd_code=B.pd_code and b.SM_CODE=C.SM_CODE(+) and A.SMC_CANCEL is null "
            SVTMNASTR = SVTMNASTR & "     and A.SMC_TSCPDCODE=d.pd_code order by smc_slno,prn_itemslno "
            oleCommand.CommandText = SVTMNASTR
            Using resultReader As OleDbDataReader = oleCommand.ExecuteReader
                resultTable.Load(resultReader)
            End Using

            dataConnection.Close()
            Return resultTable

        Catch ex As Exception
            configSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally
            oleCommand.Dispose()
            dataConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The values in smcslno are matched against A.pr_slno, not against smc_slno, so the caller
    ''' passes request serials. Each live collection row is returned with the fields a sample label
    ''' uses: patient number, name, age parts, sex, salutation prefix, group alias, barcode
    ''' character, referring doctor and service number. BMC_CACR and bmc_ipop are fixed as 'R' and
    ''' 'OP'. The inner joins to progroup and refdoctor drop any row that lacks either.
    ''' </summary>
    Public Function GetSampleDetails(ByVal smcslno As String) As DataTable
        Dim SVTMNASTR As String = ""
        Dim resultTable As New DataTable
        Dim configSetting As New AppSettings
        Dim dataConnection As New OleDb.OleDbConnection
        Dim oleCommand As New OleDb.OleDbCommand
        Dim classFunctions As New ClassDbFunctions
        Try

            dataConnection.ConnectionString = configSetting.GetConnectionString

            dataConnection.Open()

            oleCommand.Connection = dataConnection
            SVTMNASTR = " Select  A.pr_slno bmc_slno,A.smc_slno,A.SMC_MARKED,A.SMC_DATE,C.SMC_DESC,A.PD_CODE,A.SMC_TSCPDCODE,PRN_ITEMSLNO,d.pdc_desc sub, "
            ' pr_slno is returned twice, as bmc_slno and as bm_no, so the result carries the
            ' request serial under both column names.
            SVTMNASTR = SVTMNASTR & "     f.pt_no,f.ptc_ptname ptc_name,E.PRD_DATE BMD_DATE,f.ptn_yearage,f.ptn_monthage,f.ptn_dayage,f.ptc_sex,A.pr_slno bm_no,'R' BMC_CACR, "
            SVTMNASTR = SVTMNASTR & "     G.SAC_DESC Prefix,'OP' bmc_ipop,h.pgc_alias,b.PDC_BARCODECHAR,I.DOC_NAME,f.ptc_servno,b.SM_CODE,b.PDC_ALIAS MainAlias "
            SVTMNASTR = SVTMNASTR & "      from LPSampleCollection A,Prodescription B,SampleType C ,prodescription d,patprocdreqmst e,patient f,salutation g,progroup h,refdoctor i "
            SVTMNASTR = SVTMNASTR & "     where A.pr_slno IN ('" & String.Join("','", Replace(smcslno, "'", "").Split(","c).Select(Function(v) v.Trim).ToArray) & "') "
            SVTMNASTR = SVTMNASTR & "     and A.pd_code=B.pd_code and b.SM_CODE=C.SM_CODE(+) and A.SMC_CANCEL is null "
            SVTMNASTR = SVTMNASTR & "     and A.SMC_TSCPDCODE=d.pd_code and a.pr_slno=e.pr_slno "
            ' Salutation is outer joined, so a patient without one still appears, with an empty
            ' Prefix.
            SVTMNASTR = SVTMNASTR & "     and e.pt_no=f.pt_no and F.SA_CODE=g.sa_code(+) "
            SVTMNASTR = SVTMNASTR & "     and B.PG_CODE=h.pg_code and e.PRC_RFDOCODE=I.DO_CODE "
            SVTMNASTR = SVTMNASTR & "     order by smc_slno,prn_itemslno "
            oleCommand.CommandText = SVTMNASTR
            Using resultReader As OleDbDataReader = oleCommand.ExecuteReader
                resultTable.Load(resultReader)
            End Using

            dataConnection.Close()
            Return resultTable

        Catch ex As Exception
            configSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally
            oleCommand.Dispose()
            dataConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes one BARCODEPRINTLIST row per DTO, all under a single print code, and stamps
    ''' SMD_BARCODEGEN on the matching collection row. Everything happens in one transaction. The
    ''' method returns the print code on success, or Nothing after a rollback and log.
    ''' </summary>
    Public Function SaveBarCodeData(ByVal SampleCollectionBarcode As List(Of SampleCollectionPrintDto)) As String
        Dim SVTMNASTR As String = ""
        Dim ConfigSetting As New AppSettings
        Dim dtaConnection As New OleDb.OleDbConnection()
        Dim dtaCommand As New OleDb.OleDbCommand()
        Dim olTran As OleDbTransaction = Nothing

        Dim settingsDAL As New SettingsDAL

        Try

            dtaConnection.ConnectionString = ConfigSetting.GetConnectionString

            dtaConnection.Open()

            dtaCommand.Connection = dtaConnection
            olTran = dtaConnection.BeginTransaction
            dtaCommand.Transaction = olTran

            ' The print code joins three parts: the first distinct bmcslno, a random number from 0
            ' to 9999, and the time as hhmmss on the 12-hour clock. For example, bmcslno "A1", Rno
            ' 42 and 15:05:09 give "A142030509".
            Dim random As New Random
            Dim Rno As Integer = random.Next(10000)
            Dim lsCode As String

            lsCode = ""

            ' Only the first distinct bmcslno goes into the code, even when the list spans several
            ' requests. An empty list makes codeLst(0) throw, which leads to the rollback and
            ' Nothing.
            Dim codeLst As List(Of String) = SampleCollectionBarcode.Select(Function(x) x.bmcslno.ToString).Distinct.ToList()

            lsCode = codeLst(0).ToString & Rno & DateTime.Now.ToString("hhmmss").Trim()

            For Each it As SampleCollectionPrintDto In SampleCollectionBarcode

                Dim obj As SampleCollectionPrintDto = it
                SVTMNASTR = " INSERT INTO BARCODEPRINTLIST (BPC_PRINTCODE, "
                SVTMNASTR = SVTMNASTR & "                                BPC_PTNO, "
                SVTMNASTR = SVTMNASTR & "                                BPC_PTNAME, "
                SVTMNASTR = SVTMNASTR & "                                BPC_GENDER, "
                SVTMNASTR = SVTMNASTR & "                                BPC_AGE, "
                SVTMNASTR = SVTMNASTR & "                                BPC_SMCSLNO, "
                SVTMNASTR = SVTMNASTR & "                                BPD_GENDATETIME, "
                SVTMNASTR = SVTMNASTR & "                                BPN_COPIES,BPN_BMNO,BPC_BILLTYPE,BPC_OPIP,BPC_PROGROUPALIAS,BPD_SAMPLEDATE,BPC_DOCTORNAME,PTC_SERVNO,BPC_SMCDESC) "
                SVTMNASTR = SVTMNASTR & "     VALUES ('" & Replace(lsCode, "'", "''") & "', "
                SVTMNASTR = SVTMNASTR & "             '" & Replace(obj.Ptno, "'", "''") & "', "
                SVTMNASTR = SVTMNASTR & "             '" & Replace(obj.Ptname, "'", "''") & "', "
                SVTMNASTR = SVTMNASTR & "             '" & Replace(obj.Gender, "'", "''") & "', "
                SVTMNASTR = SVTMNASTR & "             '" & Replace(obj.Age, "'", "''") & "', "
                SVTMNASTR = SVTMNASTR & "             '" & Replace(obj.SampleNo, "'", "''") & "', "
                SVTMNASTR = SVTMNASTR & "             SYSDATE, "
                ' NoCopy is passed as the single positional OleDb parameter that fills the "?".
                ' The bill number is cut to its last six characters by Right. The sample date is
                ' formatted as "dd/MM/yyyy hh:mm tt" so that it matches the 'dd/MM/yyyy HH12:MI
                ' AM' mask of TO_DATE.
                SVTMNASTR = SVTMNASTR & "             ?,'" & Replace(Right(obj.Bilno, 6), "'", "''") & "','" & Replace(obj.BillType, "'", "''") & "','" & Replace(obj.PType, "'", "''") & "','" & Replace(obj.SampleChar, "'", "''") & "',TO_DATE('" & New ClassDbFunctions().GetDateString(obj.SampleDate, "dd/MM/yyyy hh:mm tt") & "','dd/MM/yyyy HH12:MI AM'),'" & Replace(obj.DocName, "'", "''") & "','" & Replace(obj.ServiceNo, "'", "''") & "','" & Replace(obj.SampleType, "'", "''") & "') "

                dtaCommand.CommandText = SVTMNASTR
                ' The command object is reused for every DTO and for the UPDATE. Clearing before
                ' adding keeps exactly one parameter for the INSERT. Clearing after it means the
                ' UPDATE, which has no "?", runs with no parameters.
                dtaCommand.Parameters.Clear()
                dtaCommand.Parameters.AddWithValue("?", obj.NoCopy)
                Dim rest As Integer = dtaCommand.ExecuteNonQuery()
                dtaCommand.Parameters.Clear()

                ' The barcode stamp goes on the collection row identified by request serial and
                ' sample serial, inside the same transaction as its print row.
                SVTMNASTR = " UPDATE  LPSampleCollection SET SMD_BARCODEGEN =SYSDATE WHERE pr_slno='" & Replace(obj.bmcslno, "'", "''") & "' AND SMC_SLNO='" & Replace(obj.SampleNo, "'", "''") & "' "
                dtaCommand.CommandText = SVTMNASTR
                dtaCommand.ExecuteNonQuery()

            Next

            ' The commit happens only after every DTO's INSERT and UPDATE have succeeded, so
            ' either all rows for this print code are saved or none are.
            olTran.Commit()
            dtaConnection.Close()
            Return lsCode

        Catch ex As Exception
            If olTran IsNot Nothing Then
                olTran.Rollback()
            End If
            ConfigSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dtaCommand.Dispose()
            dtaConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads back all print rows for one or more print codes, using the same quote-stripping and
    ''' trimmed IN-list construction. There is no explicit Close; the Dispose in Finally closes the
    ''' connection.
    ''' </summary>
    Public Function GetBarcodeData(ByVal PrintId As String) As DataTable
        Dim configSetting As New AppSettings
        Dim dataConnection As New OleDb.OleDbConnection
        Dim oleCommand As New OleDb.OleDbCommand
        Dim SVTMNASTR As String = ""
        Dim resultTable As New DataTable
        Dim usersDetailTable As New DataTable

        Try

            dataConnection.ConnectionString = configSetting.GetConnectionString()
            dataConnection.Open()

            oleCommand.Connection = dataConnection
            SVTMNASTR = " SELECT BPC_PRINTCODE,BPC_PTNO,BPC_PTNAME,BPC_GENDER,BPC_AGE,BPC_SMCSLNO,BPD_GENDATETIME,BPN_COPIES,BPN_BMNO,BPC_BILLTYPE,BPC_OPIP,BPC_PROGROUPALIAS,"
            SVTMNASTR = SVTMNASTR & " BPD_SAMPLEDATE,BPC_DOCTORNAME,PTC_SERVNO,BPC_SMCDESC FROM BARCODEPRINTLIST WHERE BPC_PRINTCODE IN ('" & String.Join("','", Replace(PrintId, "'", "").Split(","c).Select(Function(v) v.Trim).ToArray) & "' ) "

            oleCommand.CommandText = SVTMNASTR
            Using resultReader As OleDbDataReader = oleCommand.ExecuteReader
                resultTable.Load(resultReader)
            End Using

            Return resultTable

        Catch ex As Exception
            configSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCommand.Dispose()
            dataConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes every print row whose code is in the list, in one transaction. No return type is
    ''' declared, so the method returns Object: True on success, even when no row matched, and
    ''' Nothing after a rollback and log.
    ''' </summary>
    Public Function DeleteBarcodeData(ByVal PrintId As String)
        Dim SVTMNASTR As String = ""
        Dim ConfigSetting As New AppSettings
        Dim dtaConnection As New OleDb.OleDbConnection()
        Dim dtaCommand As New OleDb.OleDbCommand()
        Dim olTran As OleDbTransaction = Nothing

        Dim settingsDAL As New SettingsDAL

        Try

            dtaConnection.ConnectionString = ConfigSetting.GetConnectionString

            dtaConnection.Open()

            dtaCommand.Connection = dtaConnection
            olTran = dtaConnection.BeginTransaction
            dtaCommand.Transaction = olTran

            SVTMNASTR = " DELETE FROM  BARCODEPRINTLIST  "
            SVTMNASTR = SVTMNASTR & "  WHERE  "
            SVTMNASTR = SVTMNASTR & "  BPC_PRINTCODE IN ('" & String.Join("','", Replace(PrintId, "'", "").Split(","c).Select(Function(v) v.Trim).ToArray) & "') "
            dtaCommand.CommandText = SVTMNASTR
            Dim rest As Integer = dtaCommand.ExecuteNonQuery()

            olTran.Commit()
            dtaConnection.Close()
            Return True
        Catch ex As Exception
            If olTran IsNot Nothing Then
                If olTran IsNot Nothing Then olTran.Rollback()
            End If
            ConfigSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dtaCommand.Dispose()
            dtaConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' For each DTO, cancels the matching collection row: SMC_CANCEL becomes 'C', with reason, user
    ''' and date. Where exactly one row changed, it also unlinks the sample from its LPTESTSTATUS
    ''' row and writes an APPLOG audit entry. The whole list runs in one transaction, so True means
    ''' every DTO was processed, and False means all of them were rolled back.
    ''' </summary>
    Public Function DeleteSampleNumber(ByVal SamplcollectionArray As List(Of SampleCollectionDto)) As Boolean
        Dim SVTMNASTR As String = ""
        Dim ConfigSetting As New AppSettings
        Dim dtaConnection As New OleDb.OleDbConnection()
        Dim dtaCommand As New OleDb.OleDbCommand()
        Dim olTran As OleDbTransaction = Nothing
        Dim settingsDAL As New SettingsDAL
        Try
            dtaConnection.ConnectionString = ConfigSetting.GetConnectionString

            dtaConnection.Open()

            dtaCommand.Connection = dtaConnection
            olTran = dtaConnection.BeginTransaction
            dtaCommand.Transaction = olTran

            For Each it As SampleCollectionDto In SamplcollectionArray

                Dim obj As SampleCollectionDto = it
                SVTMNASTR = ""
                SVTMNASTR = " UPDATE LPSAMPLECOLLECTION "
                SVTMNASTR = SVTMNASTR & "   SET SMC_CANCEL = 'C', "
                ' The reason has its quotes removed rather than doubled, and it is trimmed. A
                ' Nothing Remarks throws at this point, which rolls back the batch.
                SVTMNASTR = SVTMNASTR & "    SMC_CANCELREASON = '" & obj.Remarks.Trim.Replace("'", "") & "', "
                SVTMNASTR = SVTMNASTR & "    SMC_CANCELLEDUSER = '" & Replace(obj.UserCode, "'", "''") & "', "
                SVTMNASTR = SVTMNASTR & "    SMD_CANCELDATE = SYSDATE "
                SVTMNASTR = SVTMNASTR & " WHERE     SMC_SLNO = '" & Replace(obj.SampleNo, "'", "''") & "' "
                SVTMNASTR = SVTMNASTR & "       AND SMC_TSCPDCODE = '" & Replace(obj.SubPdCode, "'", "''") & "' "
                SVTMNASTR = SVTMNASTR & "       AND PD_CODE = '" & Replace(obj.MainPdCode, "'", "''") & "' "
                ' The collection row is identified by five keys together: sample serial,
                ' sub-procedure, main procedure, item serial and request serial.
                SVTMNASTR = SVTMNASTR & "       AND PRN_ITEMSLNO = '" & Replace(obj.BillCnt, "'", "''") & "' "
                SVTMNASTR = SVTMNASTR & "       AND PR_SLNO = '" & Replace(obj.BillSlno, "'", "''") & "' "
                dtaCommand.CommandText = SVTMNASTR
                Dim iSts As Integer = dtaCommand.ExecuteNonQuery()
                ' When the cancel matched no row, or more than one, the reset and the audit entry
                ' are skipped for that DTO. The loop still continues.
                If iSts = 1 Then
                    SVTMNASTR = ""

                    'reset lptest status table record sample no 
                    SVTMNASTR = " UPDATE LPTESTSTATUS "
                    ' Clearing SMC_SLNO on the test-status row means the outer join in
                    ' GetPendingproceduresDetails no longer finds a collection. The line then
                    ' reads as 'N' again and shows up as pending for a new collection.
                    SVTMNASTR = SVTMNASTR & "   SET SMC_SLNO = NULL, "
                    SVTMNASTR = SVTMNASTR & " LTD_COLLDATE=NULL "
                    SVTMNASTR = SVTMNASTR & " WHERE     PR_SLNO = '" & Replace(obj.BillSlno, "'", "''") & "' "
                    SVTMNASTR = SVTMNASTR & "       AND PRN_ITEMSLNO = '" & Replace(obj.BillCnt, "'", "''") & "' "
                    SVTMNASTR = SVTMNASTR & "       AND PD_CODE = '" & Replace(obj.MainPdCode, "'", "''") & "' "
                    SVTMNASTR = SVTMNASTR & "       AND TSC_PDCODESUB = '" & Replace(obj.SubPdCode, "'", "''") & "' "
                    dtaCommand.CommandText = SVTMNASTR
                    Dim iStsP As Integer = dtaCommand.ExecuteNonQuery()

                    ' The text of the reset statement is written to the log file, with no
                    ' exception attached.
                    ConfigSetting.SaveTextToFile(SVTMNASTR, Nothing, "", "")

                    SVTMNASTR = ""
                    SVTMNASTR = " INSERT INTO APPLOG (APC_MODULE, "
                    SVTMNASTR = SVTMNASTR & "                    APD_DATE, "
                    SVTMNASTR = SVTMNASTR & "                    APC_DOCNO, "
                    SVTMNASTR = SVTMNASTR & "                    APD_DOCDATE, "
                    SVTMNASTR = SVTMNASTR & "                    APC_TYPE, "
                    SVTMNASTR = SVTMNASTR & "                    APC_BEFORE, "
                    SVTMNASTR = SVTMNASTR & "                    APC_ACTION, "
                    SVTMNASTR = SVTMNASTR & "                    APC_AFTER, "
                    SVTMNASTR = SVTMNASTR & "                    PT_NO, "
                    SVTMNASTR = SVTMNASTR & "                    US_CODE, "
                    SVTMNASTR = SVTMNASTR & "                    APC_REASON, "
                    SVTMNASTR = SVTMNASTR & "                    CREATED_US_CODE, "
                    SVTMNASTR = SVTMNASTR & "                    APC_MHCODE, "
                    SVTMNASTR = SVTMNASTR & "                    apc_machine, "
                    SVTMNASTR = SVTMNASTR & "                    apc_osuser, "
                    SVTMNASTR = SVTMNASTR & "                    apc_modulefrom) "
                    ' The audit entry uses module 'LR', action 'C' and type 'LP SAMPLE
                    ' CANCELLATION'. For sample S5 of Blood, the before-text reads "Cancelled
                    ' Sample No.(S5) of Blood".
                    SVTMNASTR = SVTMNASTR & "     VALUES ('LR', "
                    SVTMNASTR = SVTMNASTR & "             SYSDATE, "
                    SVTMNASTR = SVTMNASTR & "             '" & Replace(obj.BillNo, "'", "''") & "', "
                    ' The sample date is formatted with the invariant culture, so the AM/PM text
                    ' matches the HH12:MI:SS AM mask whatever the server locale is.
                    SVTMNASTR = SVTMNASTR & "             TO_DATE('" & obj.Sampledate.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM') , "
                    SVTMNASTR = SVTMNASTR & "             'LP SAMPLE CANCELLATION', "
                    SVTMNASTR = SVTMNASTR & "             'Cancelled Sample No.(" & Replace(obj.SampleNo, "'", "''") & ") of " & Replace(obj.SampleName, "'", "''") & "', "
                    SVTMNASTR = SVTMNASTR & "             'C', "
                    SVTMNASTR = SVTMNASTR & "             'Sample Cancelled', "
                    SVTMNASTR = SVTMNASTR & "             '" & Replace(obj.PatientID, "'", "''") & "', "
                    SVTMNASTR = SVTMNASTR & "             '" & Replace(obj.UserCode, "'", "''") & "', "
                    SVTMNASTR = SVTMNASTR & "             '" & obj.Remarks.Trim.Replace("'", "") & "', "
                    SVTMNASTR = SVTMNASTR & "             '" & Replace(obj.UserCode, "'", "''") & "', "
                    SVTMNASTR = SVTMNASTR & "             '" & Replace(obj.MultiHospitalCode, "'", "''") & "', "
                    SVTMNASTR = SVTMNASTR & "             '" & Replace(obj.MachineName, "'", "''") & "', "
                    SVTMNASTR = SVTMNASTR & "             '" & Replace(obj.UserName, "'", "''") & "', "
                    SVTMNASTR = SVTMNASTR & "             '" & Replace(obj.AppName, "'", "''") & "' )  "

                    dtaCommand.CommandText = SVTMNASTR
                    Dim rest As Integer = dtaCommand.ExecuteNonQuery()

                End If
            Next

            olTran.Commit()
            dtaConnection.Close()
            Return True
        Catch ex As Exception
            ' The rollback undoes the cancels, resets and audit rows of every DTO processed so far
            ' in this call.
            If olTran IsNot Nothing Then
                If olTran IsNot Nothing Then olTran.Rollback()
            End If
            ConfigSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            dtaCommand.Dispose()
            dtaConnection.Dispose()
        End Try
    End Function

End Class
