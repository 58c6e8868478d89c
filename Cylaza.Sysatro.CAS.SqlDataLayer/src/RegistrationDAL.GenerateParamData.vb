' Writes the outpatient parameter setup for the current hospital and reads its mandatory-field
' list, both over OleDb with positional ? parameters. GenerateParamData opens one connection and
' one transaction. It seeds the shared OPPARAM row only when that table is empty, always adds an
' opparam_multi row, updates multihospital, hospital and opcounter, then writes an APPLOG row, and
' commits only if every statement succeeds. Getdetails reads MANDATORYFIELDS, optionally narrowed
' to one module. Both methods take the hospital code from the ASP.NET session, and
' GenerateParamData also takes the counter code, so both must run inside a web request where
' HttpContext.Current is set.
Imports System.Data.SqlTypes
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class RegistrationDAL



    ''' <summary>
    ''' Returns True after all statements commit, and False after any exception, in which case the
    ''' transaction is rolled back and the error is logged instead of rethrown. SaveDto supplies the
    ''' column values and _ApplogDTO the audit row. Every parameter value is sent as a string: most
    ''' are built with "" &amp;, which turns Nothing into an empty string and a number into its
    ''' text, leaving the database to convert them back.
    ''' </summary>
    Function GenerateParamData(ByVal SaveDto As OpParamDto, ByVal _ApplogDTO As ApplogDto) As Boolean

        ' AppSettings supplies the connection string, the clinical user and the error logging used
        ' in the Catch block.
        Dim appSettings As New AppSettings
        Dim cn As String = "" : Dim temp As Integer = 0
        Dim StrQuery As String = ""
        Dim ty As New ClassDbFunctions
        Dim ds2 As New DataTable
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim tran As OleDbTransaction = Nothing
        Try
            ' Sets the class-level sClinicalUser from the settings before any database work;
            ' nothing else in this method reads it.
            sClinicalUser = appSettings.GetClinicalUser()
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' All following statements share this one transaction through the same command object.
            ' The OPPARAM seed, the opparam_multi insert, the three updates and the log row
            ' therefore either all persist at Commit or all vanish at Rollback.
            tran = con.BeginTransaction
            cmd.Transaction = tran

            ' Counts OPPARAM rows so the seed insert below runs only on an empty table; an
            ' existing row is left untouched and is not updated from SaveDto.
            StrQuery = "Select Count(OPC_PRKEY) from opparam "
            cmd.CommandText = StrQuery
            ' ExecuteScalar returns an Object, and assigning it to an Integer relies on implicit
            ' conversion, so the row count lands in temp as a whole number.
            temp = cmd.ExecuteScalar

            ' Only an empty OPPARAM gets the seed row. With one or more rows this whole block is
            ' skipped, and the command's parameter collection stays empty for the next statement.
            If temp = 0 Then
                ' The column list and the VALUES list below are built in parallel. OleDb ignores
                ' the "?" names and binds parameters strictly by position, so the n-th
                ' AddWithValue call fills the n-th placeholder. Adding, removing or reordering a
                ' column means changing the column name, its placeholder and its AddWithValue call
                ' at the same relative position.
                StrQuery = "  INSERT INTO OPPARAM (  "
                StrQuery = StrQuery & "  opc_visit_graceminutes,"
                StrQuery = StrQuery & "  opc_newregtype,"
                StrQuery = StrQuery & "  opc_patnamesplit," 'OPC_PATNAMESPLIT
                StrQuery = StrQuery & "  opc_admisschk, "
                StrQuery = StrQuery & "  opc_tokenentry, " 'OPC_TOKENENTRY
                StrQuery = StrQuery & "  opc_print ,"
                StrQuery = StrQuery & "  OPPARAM.OPC_CHAR,"
                StrQuery = StrQuery & "  OPPARAM.OPN_BACKDAYS,"
                StrQuery = StrQuery & "  OPPARAM.OPC_PTCODE,"
                StrQuery = StrQuery & "  OPPARAM.OPD_MINDOB,"
                StrQuery = StrQuery & "  OPPARAM.OPN_LASTVISIT,"
                StrQuery = StrQuery & "  OPPARAM.OPC_RECPORT,"
                StrQuery = StrQuery & "  Opparam.opc_rentype,"
                StrQuery = StrQuery & "  OPPARAM.OPC_REGCODE,"
                StrQuery = StrQuery & "  OPPARAM.OPC_CONCODE,"
                StrQuery = StrQuery & "  OPPARAM.OPC_RENCODE,"
                StrQuery = StrQuery & "  OPPARAM.OPC_ADVCODE,"
                StrQuery = StrQuery & "  OPPARAM.OPC_SPLCODE,"
                StrQuery = StrQuery & "  OPPARAM.OPC_MLCCODE,"
                StrQuery = StrQuery & "  OPPARAM.OPC_MODIFYCONSULT,"
                StrQuery = StrQuery & "  OPPARAM.OPC_MODIFYADVBOOK,"
                StrQuery = StrQuery & "  OPPARAM.OPC_MODIFYSPLFEE,"
                StrQuery = StrQuery & "  OPPARAM.OPC_MODIFYADMFEES,"
                StrQuery = StrQuery & "  OPC_BILLPRINT,"
                StrQuery = StrQuery & "  OPC_BILLPORT,"
                StrQuery = StrQuery & "  OPN_FORWARD,"
                StrQuery = StrQuery & "  OPN_BACKWARD,"
                StrQuery = StrQuery & "  opc_billform,"
                StrQuery = StrQuery & "  OPC_PREPRINT ,"
                StrQuery = StrQuery & "  OPC_RECPRINT,"
                StrQuery = StrQuery & "  OPN_FORWREC,"
                StrQuery = StrQuery & "  OPN_BACKREC,"
                StrQuery = StrQuery & "  OPC_RECFORM,"
                StrQuery = StrQuery & "  opc_prerec,"
                StrQuery = StrQuery & "  OPC_BILLSL,"
                StrQuery = StrQuery & "  OPC_LISTALL,"
                StrQuery = StrQuery & "  OPC_DOCVISIT,"
                StrQuery = StrQuery & "  OPC_ACCEPTAUTHORITY,"
                StrQuery = StrQuery & "  OPC_MODIFYRATE_BILLING,"
                StrQuery = StrQuery & "  OPPARAM.OPC_BARCODEPORT,"
                StrQuery = StrQuery & "  OPPARAM.OPC_BARCODEPRINT,"
                StrQuery = StrQuery & "  OPC_CROSSCODE,"
                StrQuery = StrQuery & "  STICKER_FW,"
                StrQuery = StrQuery & "  STICKER_BW,"
                StrQuery = StrQuery & "  DOB_AUTOCAL,"
                StrQuery = StrQuery & "  OPC_NATION,"
                StrQuery = StrQuery & "  OPC_BARCODE_REGSCREEN,"
                StrQuery = StrQuery & "  OPN_BILLFORWARD,"
                StrQuery = StrQuery & "  OPN_BILLBACKWARD,"
                StrQuery = StrQuery & "  opc_card_regscreen,"
                StrQuery = StrQuery & "  OPC_AUTOCHAROUT,"

                StrQuery = StrQuery & "  OPC_OPER,"
                StrQuery = StrQuery & "  OPC_THER,"
                StrQuery = StrQuery & "  OPC_ANEST,"
                StrQuery = StrQuery & "  OPC_ANEST2,"
                StrQuery = StrQuery & "  OPC_MEDCCODE,"
                StrQuery = StrQuery & "  OPC_CHIEF,"
                StrQuery = StrQuery & "  OPC_1STASST,"
                StrQuery = StrQuery & "  OPC_2NDASST,"
                StrQuery = StrQuery & "  OPC_3RDASST,"
                StrQuery = StrQuery & "  OPC_GUEST,"
                StrQuery = StrQuery & "  OPC_TOKEN_CHK,"
                StrQuery = StrQuery & "  OPC_PASSREQ,"
                StrQuery = StrQuery & "  OPC_VISITBASEDOPCREDIT,"
                StrQuery = StrQuery & "  OPC_PASSREQ_CONSOLIDATE,"
                StrQuery = StrQuery & "  OPC_PAYROLL,"
                StrQuery = StrQuery & "  opc_staffsccode,"
                StrQuery = StrQuery & "  opc_showimage,"
                StrQuery = StrQuery & "  OPC_ACCEPTDISCOUNTCATEGORY,"
                StrQuery = StrQuery & "  OPC_ALLVISITSEL_CONSOLIDATE,"
                StrQuery = StrQuery & "  OPC_DOCATTACH_CONSOLIDATE,"
                StrQuery = StrQuery & "  OPN_HOLIDAY,"
                StrQuery = StrQuery & "  OPC_PATNOGENMODE,"
                StrQuery = StrQuery & "  OPC_OPRECORD,"
                StrQuery = StrQuery & "  OPC_CHARTROOMWISE,"
                StrQuery = StrQuery & "  OPC_ISSUNEW,"
                StrQuery = StrQuery & "  OPC_MARKMESSAGE,"
                StrQuery = StrQuery & "  OPC_MRDYEARLYSERNO_REQ,"
                StrQuery = StrQuery & "  OPC_RESETMRDYEARLYSERNO,"
                StrQuery = StrQuery & "  OPC_REGVISIT,"
                StrQuery = StrQuery & "  OPC_REGREQ_NEWREG,"
                StrQuery = StrQuery & "  OPC_MOBILEREQ_NEWREG,"
                StrQuery = StrQuery & "  OPC_SENCITIZEN_PTCODE,"
                StrQuery = StrQuery & "  OPC_DOCFEES,"
                StrQuery = StrQuery & "  OPC_INSCARDPATH,"
                StrQuery = StrQuery & "  OPC_TAKENUSERREQ,"
                StrQuery = StrQuery & "  OPC_INSCARDSAVEMODE,"
                StrQuery = StrQuery & "  OPN_CROSSCONSULTDAYS,"
                StrQuery = StrQuery & "  OPC_FOREIGNSCCODE,"
                StrQuery = StrQuery & "  OPN_SENCITIZEN_AGELIMIT,"
                StrQuery = StrQuery & "  OPC_ZEROBILLPDCODE,"
                StrQuery = StrQuery & "  OPC_COLL,"
                StrQuery = StrQuery & "  OPC_PATIENTIMAGEPATH,"
                StrQuery = StrQuery & "  OPC_INSPAYMODE,"
                StrQuery = StrQuery & "OPC_BACKDAYSEDITMODE ) VALUES "

                ' Each placeholder line is followed by the AddWithValue that feeds it. For
                ' example, the first ? receives OPC_VISIT_GRACEMINUTES, matching
                ' opc_visit_graceminutes as the first column, and the second receives
                ' OPC_NEWREGTYPE for opc_newregtype.
                StrQuery = StrQuery & "  ( ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_VISIT_GRACEMINUTES)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_NEWREGTYPE)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_PATNAMESPLIT)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_ADMISSCHK)
                StrQuery = StrQuery & "?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_TOKENENTRY)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_PRINT)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_CHAR)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_BACKDAYS)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_PTCODE)
                ' The minimum birth date is the only OPPARAM value converted in SQL: to_date
                ' parses the string with the same dd/MM/yyyy mask that the next line formats with.
                StrQuery = StrQuery & " to_date(?,'dd/MM/yyyy'),"
                ' InvariantCulture keeps the separators as slashes whatever culture the server
                ' runs under, so the text always fits the mask. Day 5 of month 3 comes out as
                ' 05/03 followed by the four-digit year.
                cmd.Parameters.AddWithValue("?", SaveDto.OPD_MINDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_LASTVISIT)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_RECPORT)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_RENTYPE)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_REGCODE)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_CONCODE)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_RENCODE)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_ADVCODE)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_SPLCODE)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_MLCCODE)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_MODIFYCONSULT)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_MODIFYADVBOOK)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_MODIFYSPLFEE)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_MODIFYADMFEES)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_BILLPRINT)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_BILLPORT)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_FORWARD)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_BACKWARD)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_BILLFORM)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_PREPRINT)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_RECPRINT)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_FORWREC)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_BACKREC)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_RECFORM)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_PREREC)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_BILLSL)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_LISTALL)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_DOCVISIT)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_ACCEPTAUTHORITY)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_MODIFYRATE_BILLING)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_BARCODEPORT)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_BARCODEPRINT)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_CROSSCODE)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.STICKER_FW)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.STICKER_BW)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.DOB_AUTOCAL)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_NATION)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_BARCODE_REGSCREEN)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_BILLFORWARD)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_BILLBACKWARD)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_CARD_REGSCREEN)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_AUTOCHAROUT)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_OPER)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_THER)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_ANEST)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_ANEST2)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_MEDCCODE)

                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_CHIEF)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_1STASST)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_2NDASST)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_3RDASST)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_GUEST)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_TOKEN_CHK)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_PASSREQ)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_VISITBASEDOPCREDIT)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_PASSREQ_CONSOLIDATE)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_PAYROLL)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_STAFFSCCODE)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_SHOWIMAGE)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_ACCEPTDISCOUNTCATEGORY)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_ALLVISITSEL_CONSOLIDATE)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_DOCATTACH_CONSOLIDATE)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_HOLIDAY)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_PATNOGENMODE)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_OPRECORD)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_CHARTROOMWISE)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_ISSUNEW)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_MARKMESSAGE)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_MRDYEARLYSERNO_REQ)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_RESETMRDYEARLYSERNO)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_REGVISIT)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_REGREQ_NEWREG)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_MOBILEREQ_NEWREG)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_SENCITIZEN_PTCODE)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_DOCFEES)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_INSCARDPATH)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_TAKENUSERREQ)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_INSCARDSAVEMODE)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_CROSSCONSULTDAYS)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_FOREIGNSCCODE)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_SENCITIZEN_AGELIMIT)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_ZEROBILLPDCODE)
                StrQuery = StrQuery & " ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_COLL)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_PATIENTIMAGEPATH)
                StrQuery = StrQuery & "  ?,"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_INSPAYMODE)
                ' Closes the VALUES list without a trailing comma; its parameter,
                ' OPC_BACKDAYSEDITMODE, pairs with the last column in the list above.
                StrQuery = StrQuery & "?)"
                cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_BACKDAYSEDITMODE)


                ' CommandText is assigned only once the string is complete, so the placeholders
                ' and the parameters added above line up when it executes.
                cmd.CommandText = StrQuery
                cmd.ExecuteNonQuery()
                ' The same command is reused for every statement, so its parameters must be
                ' cleared after each execution. Otherwise the next statement would bind these
                ' leftover values first and shift every placeholder.
                cmd.Parameters.Clear()

            End If
            ' cn collects the text of each executed statement; when the seed insert is skipped, it
            ' receives the count query instead.
            cn += StrQuery
            StrQuery = ""



            ' Unlike the OPPARAM seed, this insert runs on every call, so each successful save
            ' adds another opparam_multi row carrying the hospital code from the session.
            StrQuery = StrQuery & "  INSERT INTO opparam_multi  ( "
            StrQuery = StrQuery & "  OPN_LAOPNO,"
            StrQuery = StrQuery & "  OPN_REGFEE,"
            StrQuery = StrQuery & "  OPN_RENFEE,"
            StrQuery = StrQuery & "  OPN_ADVFEE,"
            StrQuery = StrQuery & "  OPN_SPLFEE,"
            StrQuery = StrQuery & "  OPN_VSNO,"
            StrQuery = StrQuery & "  OPN_MLC,"
            StrQuery = StrQuery & "  OPN_ADVBOOK,"
            StrQuery = StrQuery & "  OPN_PETTYNO,"
            StrQuery = StrQuery & "  OPC_BILLOUTLET,"
            StrQuery = StrQuery & "  opc_appointmentsms,"
            StrQuery = StrQuery & "  opc_issfiletype2,"
            StrQuery = StrQuery & "  opc_billcounter,"

            StrQuery = StrQuery & "  opc_patinfofromcardreader,"
            StrQuery = StrQuery & "  opc_cptentryinbilling,"

            StrQuery = StrQuery & "  OPC_FIRST,"
            StrQuery = StrQuery & "  OPC_OUCODE,"
            StrQuery = StrQuery & "  opc_sep_cashcollection,"
            StrQuery = StrQuery & "  opc_obproccode,"
            StrQuery = StrQuery & "  opc_docstopalertinterval,"
            StrQuery = StrQuery & "  opc_staffcrcocode,"

            StrQuery = StrQuery & " OPN_RENPRD,"
            StrQuery = StrQuery & "  OPC_REFUNDWITHREQ,OPN_VISITCLOSEDAYS,"

            ' The last four columns, MH_CODE through OPC_BLOCKCONSOLBILLPEND, are filled by the
            ' four placeholders appended at the end of the values list.
            StrQuery = StrQuery & " MH_CODE,OPC_MOBILENOFORMAT,OPC_NATIONALIDFORMAT,OPC_BLOCKCONSOLBILLPEND) values ( "

            StrQuery = StrQuery & "  ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_LAOPNO)
            StrQuery = StrQuery & "  ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_REGFEE)
            StrQuery = StrQuery & "  ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_RENFEE)
            StrQuery = StrQuery & "  ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_ADVFEE)
            StrQuery = StrQuery & " ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_SPLFEE)
            StrQuery = StrQuery & "  ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_VSNO)
            StrQuery = StrQuery & " ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_MLC)
            StrQuery = StrQuery & " ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_ADVBOOK)
            StrQuery = StrQuery & " ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_PETTYNO)
            StrQuery = StrQuery & " ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_BILLOUTLET)
            StrQuery = StrQuery & " ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.opc_appointmentsms)
            StrQuery = StrQuery & " ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.opc_issfiletype2)
            StrQuery = StrQuery & " ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.opc_billcounter)

            StrQuery = StrQuery & " ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.opc_patinfofromcardreader)
            StrQuery = StrQuery & "  ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.opc_cptentryinbilling)

            StrQuery = StrQuery & "  ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_FIRST)
            StrQuery = StrQuery & " ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_OUCODE)
            StrQuery = StrQuery & " ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.opc_sep_cashcollection)
            StrQuery = StrQuery & "  ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.opc_obproccode)
            StrQuery = StrQuery & " ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.opc_docstopalertinterval)
            StrQuery = StrQuery & " ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_STAFFCRCOCODE)

            StrQuery = StrQuery & " ?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPN_RENPRD)
            ' One placeholder and one literal share this line. The ? is for OPC_REFUNDWITHREQ,
            ' bound on the next line, and the number after it is written straight into the SQL for
            ' OPN_VISITCLOSEDAYS, so that column takes no parameter. Val reads the leading numeric
            ' part of the text: "7" gives 7, "7x" also gives 7, and an empty or non-numeric value
            ' gives 0.
            StrQuery = StrQuery & " ?," & Val(SaveDto.opvisitclosedays) & ","
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_REFUNDWITHREQ)


            ' These four placeholders are bound in order to the session hospital code (MH_CODE),
            ' the mobile number format, the national ID format and OPC_BLOCKCONSOLBILLPEND.
            StrQuery = StrQuery & " ?,?,?,?)"
            ' The session lookup needs HttpContext.Current; a missing HoCode key yields Nothing,
            ' which the "" & concatenation turns into an empty string.
            cmd.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("HoCode"))
            cmd.Parameters.AddWithValue("?", "" & SaveDto.MobileNumberFormat)
            cmd.Parameters.AddWithValue("?", "" & SaveDto.NationalIdFormat)
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_BLOCKCONSOLBILLPEND)


            cmd.CommandText = StrQuery
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            cn += StrQuery


            StrQuery = ""

            ' Updates only the multihospital row whose MH_CODE equals the session hospital code.
            ' The SET parameters are added first and the WHERE parameter last, matching
            ' placeholder order.
            StrQuery = "update multihospital set "
            StrQuery = StrQuery & "  mhc_retassamebilltype=?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.mhc_retassamebilltype)
            StrQuery = StrQuery & "  mhc_docwiseregren=?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.mhc_docwiseregren)
            StrQuery = StrQuery & "  MHC_DEPOSITBANKREQ=?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.MHC_DEPOSITBANKREQ)
            StrQuery = StrQuery & "  MHC_CUSTOMTOKDISP=?,"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.MHC_CUSTOMTOKDISP)
            StrQuery = StrQuery & "  MHC_USERWISECASHCLOSE=?, "
            cmd.Parameters.AddWithValue("?", "" & SaveDto.MHC_USERWISECASHCLOSE)
            ' The last SET item has no trailing comma so the WHERE clause can follow directly;
            ' MHC_ADVANCEREFUNDREQ takes its value from AdvanceRefundWithRequest.
            StrQuery = StrQuery & "  MHC_ADVANCEREFUNDREQ=? "
            cmd.Parameters.AddWithValue("?", "" & SaveDto.AdvanceRefundWithRequest)


            StrQuery = StrQuery & " where multihospital.MH_CODE=?"
            cmd.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("HoCode"))
            cmd.CommandText = StrQuery
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            cn += StrQuery


            StrQuery = ""
            ' This update carries no WHERE clause, so the single bound value is written to
            ' hoc_creditcardexpdt on every row of the hospital table.
            StrQuery = "update hospital set "
            StrQuery = StrQuery & "  hoc_creditcardexpdt=?"
            cmd.Parameters.AddWithValue("?", "" & SaveDto.hoc_creditcardexpdt)
            cmd.CommandText = StrQuery
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            cn += StrQuery

            StrQuery = ""
            ' Writes the billing and cash-type settings for one counter; its eight SET values are
            ' added before the two key parameters. If no row matches, the update affects zero rows
            ' without raising an error, and the method still returns True.
            StrQuery = StrQuery & "UPDATE opcounter "
            StrQuery = StrQuery & "SET opcounter.bl_code       =?, "
            cmd.Parameters.AddWithValue("?", "" & SaveDto.bl_code)
            StrQuery = StrQuery & "  opcounter.OPC_PHOUTLET    =?, "
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_PHOUTLET)
            StrQuery = StrQuery & "  opcounter.OPC_PHCOUNTER   =?, "
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_PHCOUNTER)
            StrQuery = StrQuery & "  opcounter.OPC_PHBILLADD   =?, "
            cmd.Parameters.AddWithValue("?", "" & SaveDto.OPC_PHBILLADD)
            StrQuery = StrQuery & "  opcounter.CNC_CASHTYPE    =?, "
            cmd.Parameters.AddWithValue("?", "" & SaveDto.CNC_CASHTYPE)
            StrQuery = StrQuery & "  opcounter.CNC_CREDITTYPE  =?, "
            cmd.Parameters.AddWithValue("?", "" & SaveDto.CNC_CREDITTYPE)
            StrQuery = StrQuery & "  opcounter.CNC_COMPLITYPE  =?, "
            cmd.Parameters.AddWithValue("?", "" & SaveDto.CNC_COMPLITYPE)
            StrQuery = StrQuery & "  opcounter.CNC_OPCREDITTYPE=? "
            cmd.Parameters.AddWithValue("?", "" & SaveDto.CNC_OPCREDITTYPE)
            ' cn_code and opc_mhcode together select the counter row, and both values come from
            ' the session rather than from SaveDto.
            StrQuery = StrQuery & "WHERE cn_code=? "
            cmd.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("OpCounter"))
            StrQuery = StrQuery & "AND opc_mhcode=?"
            cmd.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("HoCode"))

            cmd.CommandText = StrQuery
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            cn += StrQuery

            ' The audit row is written on the same command and transaction, so it is rolled back
            ' together with the settings if anything before Commit fails.
            With _ApplogDTO

                StrQuery = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE ,APC_TYPE ,  "
                StrQuery = StrQuery & "APC_ACTION , US_CODE , CREATED_US_CODE  "
                ' SYSDATE is written into the SQL instead of a placeholder, so six parameters
                ' serve seven columns. APC_MODULE fills the first ?, then APC_TYPE, APC_ACTION,
                ' US_CODE, CREATED_US_CODE and apc_mhcode fill the rest in order.
                StrQuery = StrQuery & ", apc_mhcode  ) VALUES ( ? , SYSDATE ,  "
                cmd.Parameters.AddWithValue("?", "" & .APC_MODULE)
                StrQuery = StrQuery & "? , ? , "
                cmd.Parameters.AddWithValue("?", "" & .APC_TYPE)
                cmd.Parameters.AddWithValue("?", "" & .APC_ACTION)
                StrQuery = StrQuery & " ? ,  ? , ?  )  "
                cmd.Parameters.AddWithValue("?", "" & .US_CODE)
                cmd.Parameters.AddWithValue("?", "" & .CREATED_US_CODE)
                cmd.Parameters.AddWithValue("?", "" & .apc_mhcode)

                cmd.CommandText = StrQuery
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

            End With
            ' Commit is reached only after every ExecuteNonQuery above has succeeded; on paths
            ' that skip the Close here, Dispose in Finally closes the connection.
            tran.Commit()
            con.Close()

            Return True

        Catch ex As Exception
            ' tran stays Nothing if the failure came while reading settings, opening the
            ' connection or starting the transaction, and then there is nothing to roll back.
            If tran IsNot Nothing Then tran.Rollback()
            ' The log entry records the class name, method name, exception message and the
            ' request's raw URL; reading RawUrl needs a live HttpContext here as well.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Callers see only False; the exception itself is not passed on.
            Return False
        Finally
            ' Runs on both the success and failure paths; disposing the connection also closes it
            ' when an exception left it open.
            cmd.Dispose()
            con.Dispose()

        End Try
    End Function


    ''' <summary>
    ''' Returns the MANDATORYFIELDS rows for the session hospital as a DataTable with screen, field
    ''' description, required flag, field and module columns. An empty Requestfrom returns every
    ''' module's rows in no set order. Any other value restricts the rows to that module and sorts
    ''' them by screen, then field description. If an exception occurs, it is logged and the
    ''' function ends without a Return, so the caller receives Nothing rather than an empty table.
    ''' </summary>
    Public Function Getdetails(Optional ByVal Requestfrom As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand

        Dim ds As New DataTable
        Dim sql As String = ""
        Try
            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' Requestfrom defaults to an empty string, which selects the unfiltered query.
            If Requestfrom = "" Then
                sql = "select MDC_SCREEN,MDC_FIELDDESC,MDC_REQ,MDC_FIELD,MDC_MODULE from MANDATORYFIELDS WHERE MDC_MHCODE=? "
                cmd.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("HoCode"))
            Else
                sql = "select MDC_SCREEN,MDC_FIELDDESC,MDC_REQ,MDC_FIELD,MDC_MODULE from MANDATORYFIELDS where MDC_MODULE=? AND  MDC_MHCODE=? order by MDC_SCREEN, mdc_FieldDesc  "
                ' The module is bound before the hospital code because MDC_MODULE=? comes before
                ' MDC_MHCODE=? in the SQL, and OleDb binds by position.
                cmd.Parameters.AddWithValue("?", Requestfrom)
                cmd.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("HoCode"))
            End If

            cmd.CommandText = sql
            ' Load copies all rows and builds the columns from the reader's schema; the Using
            ' block closes the reader before the connection is closed.
            Using dr As OleDbDataReader = cmd.ExecuteReader() 'dr for datasource,reader command execute
                ds.Load(dr)
            End Using
            con.Close()
            ' A query with no matching rows still returns a table that has its columns and zero
            ' rows.
            Return ds
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            ' Disposes on both success and failure, so the connection is released even when the
            ' Catch block leaves the function without a value.
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

End Class
