' Saves billing parameter settings and reads billing lookups from an Oracle database over OLE DB,
' as part of the partial BillingDAL class. SaveBillingParameter sends four updates and an audit
' insert through one command on one connection inside one transaction, so they commit together or
' are rolled back together. The read methods each open their own connection, run a single query,
' and return a scalar or a DataTable loaded from a reader. Every method takes its connection
' string from AppSettings, logs failures through AppSettings.SaveTextToFile with the current
' request's raw URL, and disposes the command and connection in Finally. Several statements read
' the user and hospital codes from the ASP.NET session, so they need a live HttpContext.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class BillingDAL
    ''' <summary>
    ''' Returns True only after all five statements run and the commit succeeds. Any exception rolls
    ''' back and returns False instead of throwing, so callers must check the result. All three row
    ''' keys come from _billParamDto: Bc_Code for Billcounter, Mh_Code for Multihospital and Cn_Code
    ''' for Blcounter. The other DTOs only supply column values.
    ''' </summary>
    Public Function SaveBillingParameter(_billParamDto As BillingParamDto, _multihospitalDto As MultiHospitalDto, _hospitalDto As HospitalDto, _blcounterDto As BlCounterDto) As Boolean
        Dim appSettings As New AppSettings
        Dim objDbFunctions As New ClassDbFunctions
        Dim myconnection As New OleDbConnection
        Dim objOleDbTransaction As OleDbTransaction
        Dim myCommand As New OleDbCommand
        Dim sSql As String
        Try
            myconnection.ConnectionString = appSettings.GetConnectionString()
            myconnection.Open()
            myCommand.Connection = myconnection
            ' The transaction must be assigned to the command. OLE DB rejects a command that runs
            ' on a connection with a pending local transaction unless the command is enlisted in
            ' it.
            objOleDbTransaction = myconnection.BeginTransaction
            myCommand.Transaction = objOleDbTransaction
            ' Update Billing Parameters
            With _billParamDto
                ' The description, alias and four address fields are upper-cased before saving.
                ' Every text value has its single quotes doubled so it stays inside its literal:
                ' O'NEIL becomes O''NEIL. Numeric fields such as Bcn_For are appended as they are,
                ' so their text form must be a valid SQL number.
                sSql = "Update Billcounter Set Bcc_Desc = '" & Replace(.Bcc_Desc.ToUpper, "'", "''") & "',Bcc_Alias = '" & Replace(.Bcc_Alias.ToUpper, "'", "''") & "'," & _
                          "Bcc_Add1 = '" & Replace(.Bcc_Add1.ToUpper, "'", "''") & "',Bcc_Add2 = '" & Replace(.Bcc_Add2.ToUpper, "'", "''") & "',Bcc_Add3 = '" & Replace(.Bcc_Add3.ToUpper, "'", "''") & "'," & _
                          "Bcc_Add4 = '" & Replace(.Bcc_Add4.ToUpper, "'", "''") & "',Ou_Code = '" & Replace(.Ou_Code, "'", "''") & "',Mc_Code = '" & Replace(.Mc_Code, "'", "''") & "'," & _
                          "Bcc_Billform = '" & Replace(.Bcc_Billform, "'", "''") & "',Bcn_For= " & .Bcn_For & ",Bcn_Back = " & .Bcn_Back & ",Bcn_Advform = " & .Bcn_Advform & "," & _
                          "Bcn_Advbak = " & .Bcn_Advbak & ",Bcn_Advfor = " & .Bcn_Advfor & ",Bcn_Preprint = '" & Replace(.Bcn_Preprint, "'", "''") & "', Bcc_Colorprint = '" & Replace(.Bcc_Colorprint, "'", "''") & "', " & _
                          "Bcc_Status = '" & Replace(.Bcc_Status, "'", "''") & "'," & _
                          "Bcc_Refundrequest_Req = '" & Replace(.Bcc_Refundrequest_Req, "'", "''") & "'," & _
                          "Bcc_Cashtype = '" & Replace(.Bcc_Cashtype, "'", "''") & "',Bcc_Complitype = '" & Replace(.Bcc_Complitype, "'", "''") & "', Bcc_Credittype = '" & Replace(.Bcc_Credittype, "'", "''") & "', " & _
                          "Bcc_Ipcredittype = '" & Replace(.Bcc_Ipcredittype, "'", "''") & "',Bcc_Opcredittype = '" & Replace(.Bcc_Opcredittype, "'", "''") & "',Blc_Billno = '" & Replace(.Blc_Billno, "'", "''") & "', " & _
                          "Bcc_Bilsep = '" & Replace(.Bcc_Bilsep, "'", "''") & "',Bcn_Cash = " & .Bcn_Cash & ", Bcn_Credit = " & .Bcn_Credit & ", " & _
                          "Bcn_Compli = " & .Bcn_Compli & ",Bcn_Inpat = " & .Bcn_Inpat & ", Bcn_Oppat = " & .Bcn_Oppat & "," & _
                          "Bcn_Refcash = " & .Bcn_Refcash & ",Bcn_Refcredit = " & .Bcn_Refcredit & ", Bcn_Refcompli = " & .Bcn_Refcompli & ", " & _
                          "Bcn_Refinpat = " & .Bcn_Refinpat & ","
                ' Comparing with Nothing treats the type's default value as "no stock date", and
                ' that case is written as NULL. The trailing comma in both branches lets the next
                ' fragment start directly with a column.
                If .Bcd_Stockdate <> Nothing Then
                    ' The date is written as dd/MM/yyyy text and parsed back by Oracle's TO_DATE
                    ' with the same mask. This keeps the stored value independent of the database
                    ' session's date format.
                    sSql = sSql & "Bcd_Stockdate = To_Date('" & (New ClassDbFunctions).GetDateString(.Bcd_Stockdate, "dd/MM/yyyy") & "','dd/MM/yyyy')," & ""
                Else
                    sSql = sSql & "Bcd_Stockdate =Null,"
                End If
                ' The SET list ends with Bcn_Creditdecround and no trailing comma, which is why
                ' the Where clause can follow directly. BlockRefund and CreditBillForRegPat feed
                ' columns whose names differ from the DTO properties.
                sSql = sSql & "Bcn_Netdecround = " & .Bcn_Netdecround & "," & _
                            "Bcc_Inpat_Defpaymode = '" & Replace(.Bcc_Inpat_Defpaymode, "'", "''") & "',Bcc_Partpend = '" & Replace(.Bcc_Partpend, "'", "''") & "', Bcc_Iprate = '" & Replace(.Bcc_Iprate, "'", "''") & "'," & _
                            " Bcc_Samepttypebill = '" & Replace(.Bcc_Samepttypebill, "'", "''") & "',Bcc_Sep_Cashcollection = '" & Replace(.Bcc_Sep_Cashcollection, "'", "''") & "'," & _
                            "Bcc_Nameedit = '" & Replace(.Bcc_Nameedit, "'", "''") & "',Bcc_Diableallratefield = '" & Replace(.Bcc_Diableallratefield, "'", "''") & "', Bcn_Item_Catg_Selection = '" & Replace(.Bcn_Item_Catg_Selection, "'", "''") & "'" & _
                            ",Outletwise_Items = '" & Replace(.Outletwise_Items, "'", "''") & "',Scheme_Itemsonly = '" & Replace(.Scheme_Itemsonly, "'", "''") & "',Scheme_Procedurename = '" & Replace(.Scheme_Procedurename, "'", "''") & "'," & _
                            " Bcc_Acceptauthority = '" & Replace(.Bcc_Acceptauthority, "'", "''") & "',Bcc_Reqselection = '" & Replace(.Bcc_Reqselection, "'", "''") & "',Bcc_Outletwiseadvsettlement = '" & Replace(.Bcc_Outletwiseadvsettlement, "'", "''") & "'," & _
                            "Bcc_Acceptcategory = '" & Replace(.Bcc_Acceptcategory, "'", "''") & "', Bcc_Aliasentryinbilling = '" & Replace(.Bcc_Aliasentryinbilling, "'", "''") & "', " & _
                            "Bcc_Ptnomust = '" & Replace(.Bcc_Ptnomust, "'", "''") & "', Bcc_Validinsurance_Check = '" & Replace(.Bcc_Validinsurance_Check, "'", "''") & "',Bcc_Tokengen_Bill = '" & Replace(.Bcc_Tokengen_Bill, "'", "''") & "', " & _
                            "Bcc_Modifyrate_Billing = '" & Replace(.Bcc_Modifyrate_Billing, "'", "''") & "',bcc_blrefundblckresultentry='" & Replace(.BlockRefund, "'", "''") & "', BCC_BLOCKCREDITNONREGPAT='" & Replace(.CreditBillForRegPat, "'", "''") & "',Bcn_Creditdecround = " & .Bcn_Creditdecround & _
                            " Where Bc_Code = '" & Replace(.Bc_Code, "'", "''") & "'"

                myCommand.CommandText = sSql
                myCommand.ExecuteNonQuery()
            End With
            ' Update Multihospital
            With _multihospitalDto
                ' Updates the Multihospital row whose Mh_Code comes from the billing DTO, not from
                ' _multihospitalDto.
                sSql = "Update Multihospital Set Mhc_Retassamebilltype = '" & Replace(.Mhc_Retassamebilltype, "'", "''") & "',Mhc_Printlonglogo = '" & Replace(.Mhc_Printlonglogo, "'", "''") & "',Mhc_Blpartialpay = '" & Replace(.Mhc_Blpartialpay, "'", "''") & "', " & _
                      "Mhc_Billingprocroom = '" & Replace(.Mhc_Billingprocroom, "'", "''") & "', Laboutlet = '" & Replace(.Laboutlet, "'", "''") & "', Radoutlet = '" & Replace(.Radoutlet, "'", "''") & "'" & _
                      "Where Mh_Code = '" & Replace(_billParamDto.Mh_Code, "'", "''") & "'"
                myCommand.CommandText = sSql
                myCommand.ExecuteNonQuery()
            End With
            'Update Hospital'
            With _hospitalDto
                ' This update has no Where clause, so every row in Hospital receives these four
                ' values.
                sSql = "Update Hospital Set Hoc_Cinnumber = '" & Replace(.Hoc_Cinnumber, "'", "''") & "',Hoc_Nonptdefault_Ptcode = '" & Replace(.Hoc_Nonptdefault_Ptcode, "'", "''") & "'," & _
                    "Hoc_Hmsweblinkpath = '" & Replace(.Hoc_Hmsweblinkpath, "'", "''") & "',Hoc_Autopackagebillapproval = '" & Replace(.Hoc_Autopackagebillapproval, "'", "''") & "'"
                myCommand.CommandText = sSql
                myCommand.ExecuteNonQuery()
            End With
            'Update Counter Table
            With _blcounterDto
                ' The statement text is built here but only assigned and executed after the With
                ' block ends. Bcc_Partialpay_Opcounter and Bcc_Partialpay_Ipcounter go to the
                ' Blcounter row matching Cn_Code.
                sSql = "Update Blcounter Set Bcc_Partialpay_Opcounter = '" & Replace(.Bcc_Partialpay_Opcounter, "'", "''") & "',Bcc_Partialpay_Ipcounter = '" & Replace(.Bcc_Partialpay_Ipcounter, "'", "''") & "'" & _
                        " Where Cn_Code = '" & Replace(_billParamDto.Cn_Code, "'", "''") & "'"
            End With
            myCommand.CommandText = sSql
            myCommand.ExecuteNonQuery()
            ' Write Application Log
            sSql = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
            sSql = sSql & "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, "
            sSql = sSql & "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) "
            ' Both dates in the audit row come from the database clock (Sysdate), the action code
            ' is 'M' and the before value is Null.
            sSql = sSql & "Values ('BL',Sysdate,Null,Sysdate,'Parameter Setting', "
            sSql = sSql & "Null, "
            sSql = sSql & "'M', "
            ' The after value records which rows were changed. For example, Bc_Code 01 and Cn_Code
            ' 02 give 'Bccode 01 Counter 02'.
            sSql = sSql & "'Bccode " & Replace(_billParamDto.Bc_Code, "'", "''") & " Counter " & Replace(_billParamDto.Cn_Code, "'", "''") & "', "
            sSql = sSql & "Null, "
            ' The session user code fills both Us_Code and Created_Us_Code, and the session HoCode
            ' fills Apc_Mhcode.
            sSql = sSql & "'" & HttpContext.Current.Session("UserCode") & "', "
            sSql = sSql & "'Parameter Setting', "
            sSql = sSql & "'" & HttpContext.Current.Session("UserCode") & "', "
            sSql = sSql & "'" & HttpContext.Current.Session("HoCode") & "', "
            ' MachineName and UserName describe the web server process that runs this code, not
            ' the browser's machine.
            sSql = sSql & "'" & Environment.MachineName & "', "
            sSql = sSql & "'" & Environment.UserName & "', "
            sSql = sSql & "'" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(4) & "') "
            myCommand.CommandText = sSql
            myCommand.ExecuteNonQuery()
            ''Commit Transaction on successful completion of the method
            objOleDbTransaction.Commit()
            ' The explicit Close happens before returning True; Finally still disposes the command
            ' and connection.
            myconnection.Close()
            Return True
        Catch ex As Exception
            ''Rollback pending updates in case of any exceptions
            If objOleDbTransaction IsNot Nothing Then
                ' The transaction is rolled back only if it was started. If Open or
                ' BeginTransaction failed, there is nothing to roll back.
                If objOleDbTransaction IsNot Nothing Then objOleDbTransaction.Rollback()
            End If
            ' GetCurrentMethod inside the Catch reports this method's name. The log line reads
            ' HttpContext.Current.Request, so logging also needs a request context.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & _
            ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & _
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            myCommand.Dispose()
            myconnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Asks the database function FIND_DISCHIPNO for a value for the given patient number by
    ''' selecting it from dual. A Nothing argument is bound as an empty string.
    ''' </summary>
    Public Function BL_FindDisIpNo(ptno As String) As String
        Dim sSql As String = ""
        Dim Discno As String = ""
        Dim appSettings As New AppSettings
        Dim objDbFunctions As New ClassDbFunctions
        Dim myconnection As New OleDbConnection
        Dim myCommand As New OleDbCommand
        Try
            myconnection.ConnectionString = appSettings.GetConnectionString()
            myconnection.Open()
            myCommand.Connection = myconnection
            sSql = " select FIND_DISCHIPNO(?) from dual "
            myCommand.CommandText = sSql
            ' OLE DB binds "?" placeholders by position, so the parameter name is ignored and only
            ' the order matters.
            myCommand.Parameters.AddWithValue("ptno", If(ptno, ""))
            ' Concatenating with an empty string turns the Object returned by ExecuteScalar into a
            ' String, so a Nothing result comes back as "".
            Discno = myCommand.ExecuteScalar & ""
            Return Discno
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
          System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & _
          ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & _
          System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure returns Nothing, while an empty result returns "". Callers can use this to
            ' tell an error from a missing value.
            Return Nothing
        Finally
            myCommand.Dispose()
            myconnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the user's two maximum discount percentages for one hospital, taken only from
    ''' userclinics rows with STATUS 'Y'. NVL turns a missing percentage into '0' instead of DBNull.
    ''' If no active row matches, the table is empty.
    ''' </summary>
    Public Function BL_USERDISCRIGHT(usCode As String, mhCode As String) As DataTable
        Dim objUserClinicsDto As New DataTable
        Dim sSql As String = ""
        Dim appSettings As New AppSettings
        Dim objDbFunctions As New ClassDbFunctions
        Dim myconnection As New OleDbConnection
        Dim myCommand As New OleDbCommand
        Try
            myconnection.ConnectionString = appSettings.GetConnectionString()
            myconnection.Open()
            myCommand.Connection = myconnection
            sSql = "  select NVL(GRN_MAXDISCOUTPER,'0')GRN_MAXDISCOUTPER,NVL(INSURED_MAXDISCOUTPER,'0')INSURED_MAXDISCOUTPER "
            sSql = sSql & "  from userclinics where us_code = ? AND MH_CODE=? and STATUS = 'Y' "
            myCommand.CommandText = sSql
            ' The user code must be added before the hospital code, because the placeholders are
            ' matched in that order.
            myCommand.Parameters.AddWithValue("usCode", If(usCode, ""))
            myCommand.Parameters.AddWithValue("mhCode", If(mhCode, ""))
            Using OraDa As OleDbDataReader = myCommand.ExecuteReader()
                objUserClinicsDto.Load(OraDa)
            End Using
            myconnection.Close()
            Return objUserClinicsDto
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
          System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & _
          ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & _
          System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The wrapper message is the same text used by other methods, so the inner exception
            ' and the log line identify where the failure happened.
            Throw New Exception("Failed to BillingDAL GetCounterDetails.", ex)
        Finally
            myCommand.Dispose()
            myconnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the patient's sc_code for the given patient number and hospital, one row per
    ''' matching patient. Oracle treats '' as NULL, so nvl(sc_code,'') still returns DBNull when the
    ''' code is missing.
    ''' </summary>
    Public Function GetInsuranceDetlForPendingPt(ByVal pt_no As String, mhCode As String) As DataTable
        Dim GetDetails As New DataTable
        Dim sSql As String = ""
        Dim appSettings As New AppSettings
        Dim objDbFunctions As New ClassDbFunctions
        Dim myconnection As New OleDbConnection
        Dim myCommand As New OleDbCommand
        Try
            myconnection.ConnectionString = appSettings.GetConnectionString()
            myconnection.Open()
            myCommand.Connection = myconnection
            sSql = "  SELECT nvl(sc_code,'')sc_code FROM PATIENT  where   pt_no=? and ptc_mhcode=?  "
            myCommand.CommandText = sSql
            myCommand.Parameters.AddWithValue("pt_no", If(pt_no, ""))
            myCommand.Parameters.AddWithValue("mhCode", If(mhCode, ""))
            Using OraDa As OleDbDataReader = myCommand.ExecuteReader()
                GetDetails.Load(OraDa)
            End Using
            myconnection.Close()
            Return GetDetails
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
          System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & _
          ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & _
          System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to BillingDAL GetCounterDetails.", ex)
        Finally
            myCommand.Dispose()
            myconnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists outpatient order requests for the session hospital: requests that are not cancelled,
    ''' are linked to a visit (VISIT_SLNO set) and have no IP_NO. Each row is joined to its patient,
    ''' salutation, doctor and, if present, patient type.
    ''' </summary>
    Public Function LoadInvestigationOrders(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim objLabOrderDto As New DataTable
        Dim appSettings As New AppSettings
        Dim objDbFunctions As New ClassDbFunctions
        Dim myconnection As New OleDbConnection
        Dim myCommand As New OleDbCommand
        Dim Str As String = ""
        Try
            myconnection.ConnectionString = appSettings.GetConnectionString()
            myconnection.Open()
            myCommand.Connection = myconnection

            ' The displayed date is PRD_ORDERED_DATE, falling back to PRD_DATE when no ordered
            ' date is set.
            Str = Str & " select NVL(TO_CHAR(PATPROCDREQMST.PRD_ORDERED_DATE,'dd/MM/yyyy'),TO_CHAR(PATPROCDREQMST.PRD_DATE,'dd/MM/yyyy')) AS PRD_ORDERED_DATE, PATPROCDREQMST.PT_NO As PT_NO,INITCAP (patient.ptc_ptname) ptc_ptname, "
            ' The age text joins the year, month and day parts and skips any part that is zero or
            ' null. For example, 34 years, 0 months and 5 days gives '34Y ' plus '' plus '5D ',
            ' which is '34Y 5D '.
            Str = Str & "  DECODE (NVL (patient.PTN_YEARAGE, 0), 0, '', patient.PTN_YEARAGE "
            Str = Str & " || 'Y ')"
            Str = Str & " || DECODE (NVL (patient.PTN_MONTHAGE, 0), 0, '', patient.PTN_MONTHAGE "
            Str = Str & " || 'M ')"
            Str = Str & " || DECODE (NVL (patient.PTN_DAYAGE, 0), 0, '', patient.PTN_DAYAGE "
            Str = Str & " || 'D ') AS PtAge, "
            Str = Str & " initcap(pattype.ptc_desc) ptc_desc,"
            Str = Str & " salutation.sac_alias sac_alias,"
            Str = Str & " INITCAP (doctor.doc_name)         AS doc_name,"
            Str = Str & " PATPROCDREQMST.DO_CODE,"
            ' Sex codes other than M, F, O and T produce NULL for PtGender.
            Str = Str & " DECODE(ptc_sex, 'M', 'Male', 'F', 'Female', 'O', 'Other', 'T', 'Transgender') AS PtGender, PATPROCDREQMST.PRC_MHCODE, "
            Str = Str & " patient.PTC_EMAIL                 AS PTC_EMAIL, PRD_DATE,"
            Str = Str & " PATPROCDREQMST.VISIT_SLNO, "
            ' FutureReq holds the text 'False' when there is no ordered date; otherwise it holds
            ' the ordered date as text.
            Str = Str & " NVL(TO_CHAR(PATPROCDREQMST.PRD_ORDERED_DATE,'dd/MM/yyyy'),'False') AS FutureReq "
            Str = Str & "  from"
            Str = Str & "   patient,"
            Str = Str & "   pattype,"
            Str = Str & "   Salutation,"
            Str = Str & "   PATPROCDREQMST,"
            Str = Str & "   doctor"
            Str = Str & " where"
            Str = Str & "  patient.sa_code = salutation.sa_code"
            Str = Str & "  AND PATPROCDREQMST.do_code  = doctor.DO_CODE"
            ' The (+) makes pattype an outer join, so patients without a type still appear with a
            ' null description. Salutation and doctor are inner joins, so requests missing either
            ' are left out.
            Str = Str & "  AND patient.pt_code    = pattype.pt_code(+) "
            Str = Str & "  AND patient.pt_no      = PATPROCDREQMST.pt_no"
            Str = Str & "  AND NVL(PATPROCDREQMST.PRC_CANCEL,'N') != 'C' "
            Str = Str & "  AND PATPROCDREQMST.VISIT_SLNO IS NOT NULL"
            Str = Str & " AND PATPROCDREQMST.IP_NO IS NULL and PRC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
            ' The caller's filter is inserted as raw SQL after the fixed predicates and before
            ' ORDER BY. It therefore has to begin with a connective such as AND. The default empty
            ' string adds nothing.
            If sFilterConditions.Trim.Length > 0 Then
                Str = Str & " " & sFilterConditions.Trim
            End If
            ' In an ascending Oracle sort, rows with no ordered date come last.
            Str = Str & "  order by PATPROCDREQMST.PRD_ORDERED_DATE ASC"
            myCommand.CommandText = Str
            Using OraDa As OleDbDataReader = myCommand.ExecuteReader()
                objLabOrderDto.Load(OraDa)
            End Using
            myconnection.Close()
            Return objLabOrderDto
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & _
            ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & _
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The error is logged and then rethrown wrapped, so callers receive an exception
            ' rather than an empty table.
            Throw New Exception("Failed to BillingDAL LoadInvestigationOrders.", ex)
        Finally
            myCommand.Dispose()
            myconnection.Dispose()
        End Try
    End Function
End Class
