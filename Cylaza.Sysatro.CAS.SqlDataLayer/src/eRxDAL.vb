' Moves electronic prescriptions (eRx) through an OleDb database in stages. SaveERxUpload and
' GenDHAEPrescriptionXML stage a consult's coded drugs in ERXUPLOADMAST/ERXUPLOADDETL and write
' the request XML. Save_eRx_pharmacy, Save_ExternaleRx_pharmacy and UpdateExternalErx turn
' received or staged prescriptions into pharmacy drug requests (PATDRGREQMST/PATDRGREQDET), and
' later methods record authorization replies, dispensing, claim submission and a log. Database
' methods open their own connection from AppSettings, and those that write run one transaction
' that is rolled back and logged through SaveTextToFile on any exception. Stages are tied together
' by the DR_SLNO stamped onto ERXUPLOADDETL rows and by ERC_ status flags on ERXUPLOADMAST that
' later calls set, reset and read.
Imports System.IO
Imports System.Web
Imports System.Xml
Imports System.Xml.Schema
Imports Cylaza.Sysatro.CAS.Core
Public Class eRxDAL
#Region " Class Level Declarations "
    ''' <summary>
    ''' Schema prefix read from GetClinicalUser and pasted straight in front of table names with no
    ''' separator added. Each method that uses it reassigns it on entry, so no method depends on a
    ''' value left behind by an earlier call.
    ''' </summary>
    Private sClinicalUser As String = ""
#End Region

#Region "eRx Pharmacy Download"
    ''' <summary>
    ''' Creates a pharmacy drug request from an eRx request XML whose prescription lines were
    ''' earlier staged and linked under eRxReferenceNo. It returns one of three things: the new
    ''' DR_SLNO; "NO-DATA" when no uncancelled, not-yet-requested staged line matches; or a text
    ''' starting "Failed to Download" on any error. It does not rethrow, so callers must tell these
    ''' outcomes apart by value.
    ''' </summary>
    Function Save_eRx_pharmacy(ByVal sMemberId As String, ByVal eRxReferenceNo As String, ByVal sXml As String, ByVal eRxFileID As String) As String
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim c As New SQLDataLayer.AppSettings
        Dim trans As OleDb.OleDbTransaction
        Dim dtDOB As Date
        Dim sSql, sMessage, DRSLNO, sExpMsg, sEUCMHCODE As String
        Dim LastVSNSno As String = ""
        DRSLNO = ""
        Dim dtTemp As New DataTable
        sExpMsg = ""
        Dim xdoc As XmlDocument = New XmlDocument
        Dim clsdb As ClassDbFunctions = New ClassDbFunctions
        Try
            ' The XML is parsed before the connection opens, so malformed input fails while trans
            ' is still Nothing; the Catch guards Rollback with that Nothing check.
            xdoc.LoadXml(sXml)
            ' sEUCMHCODE is the clinical-user prefix; the prescription, consult and dosage tables
            ' are read through it, while the ERXUPLOAD tables are named bare.
            sEUCMHCODE = c.GetClinicalUser
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' Everything from here to Commit shares one transaction, so the master row, diagnoses,
            ' detail rows and the DR_SLNO stamps on ERXUPLOADDETL are kept or discarded together.
            trans = cn.BeginTransaction
            cmd.Transaction = trans

            ' Each returned row is one staged line (C) joined to its prescription line (A) by
            ' ERXUPID and IT_CODE, with the consult date and the dosage alias. C.DR_SLNO IS NULL
            ' keeps only lines never turned into a request, and B.CANCELLED='N' drops uploads
            ' cancelled by CancelUploadedeRx.
            sSql = " SELECT A.ERXUPID,C.IT_CODE,C.CM_CODE,B.PT_NO,B.VSC_SLNO,B.DO_CODE,D.VSD_DATE ,A.PH_CODE,A.REMARKS,E.DSC_ALIAS Frequency,A.VSN_ORDER,C.ACT_CODE, C.ACT_QTY TotalQty,  "
            sSql = sSql & "A.VSN_DAYS Period,A.VSN_QTY Dosage,A.ITN_MRP MRP,Decode(C.DR_SLNO,null,'N','Y') Downloaded, B.INS_SLNO INS_SLNO,B.EUC_MHCODE "
            sSql = sSql & "FROM " & sEUCMHCODE & "OPMEDICINEPRESC A, ERXUPLOADMAST B, ERXUPLOADDETL C, " & sEUCMHCODE & "OPPATIENTCONSULT D," & sEUCMHCODE & "DOSAGEMAST E WHERE  "
            sSql = sSql & "A.ERXUPID=B.ERXUPID AND "
            sSql = sSql & "A.ERXUPID=C.ERXUPID AND "
            sSql = sSql & "B.OPN_KEY=D.OPN_KEY AND  A.IT_CODE=C.IT_CODE and "
            sSql = sSql & "A.DS_CODE=E.DS_CODE and B.CANCELLED='N' AND C.DR_SLNO IS NULL "
            ' Val keeps only the leading number: "123" gives 123, "12AB" gives 12, and "AB" gives
            ' 0, which normally matches nothing and ends in NO-DATA.
            sSql = sSql & " and B.ERXREFNO=" & Val(eRxReferenceNo)
            sSql = sSql & "order by VSN_ORDER "
            cmd.CommandText = sSql
            Using rd As OleDb.OleDbDataReader = cmd.ExecuteReader
                dtTemp.Load(rd)
            End Using
            ' With no rows the method returns without committing; the open transaction is
            ' discarded when the connection is disposed in Finally.
            If dtTemp.Rows.Count > 0 Then
                ' The request serial comes from the database function gen_med_req_slno, fed the
                ' current year and the session's HoCode. It is read inside the transaction and
                ' reused as the key for every row written below.
                sSql = " Select  gen_med_req_slno(" & Date.Today.Year & ",'" & HttpContext.Current.Session("HoCode") & "') from dual "
                cmd.CommandText = sSql
                DRSLNO = cmd.ExecuteScalar()
                'Save Master 
                Dim objHead As XmlNode = xdoc.SelectNodes("eRx.Request/Header").Item(0)
                ' Item(0) of an empty node list is Nothing, so a missing Header, Prescription,
                ' Patient or Encounter element raises an exception on first use. That ends in the
                ' Failed return with everything rolled back.
                Dim objPresc As XmlNode = xdoc.SelectNodes("eRx.Request/Prescription").Item(0)
                Dim objPt As XmlNode = xdoc.SelectNodes("eRx.Request/Prescription/Patient").Item(0)
                Dim objEnc As XmlNode = xdoc.SelectNodes("eRx.Request/Prescription/Encounter").Item(0)
                ' Patient, visit, pharmacy and doctor come from the first fetched row, while
                ' payer, member and encounter data come from the XML. OleDb binds ? markers by
                ' position, not by name, so the AddWithValue calls below must follow the marker
                ' order: ERXREFNO, PAYERID, CLINICIAN, MEMBERID, EMIRATESID, WEIGHT, FACILITYID,
                ' ENCOUNTERTYPE, ERXFILEID, SENDERID.
                sSql = " insert into PATDRGREQMST( DR_SLNO,PT_NO,VSC_SLNO, DRD_DATE, PH_CODE, DO_CODE,  OU_CODE, "
                sSql = sSql & "  US_CODE, DRC_PRIORITY,ERXREFNO, PAYERID, CLINICIAN, MEMBERID, EMIRATESID, DOB, WEIGHT, FACILITYID, ENCOUNTERTYPE,INS_SLNO, ERXFILEID,SENDERID,DRC_MHCODE) "
                sSql = sSql & "  values( "
                sSql = sSql & "  '" & DRSLNO & "',"
                sSql = sSql & "  '" & dtTemp.Rows(0)("PT_NO") & "',"
                sSql = sSql & " '" & dtTemp.Rows(0)("VSC_SLNO") & "',"
                sSql = sSql & "  trunc(sysdate),"
                sSql = sSql & "  '" & dtTemp.Rows(0)("PH_CODE") & "',"
                sSql = sSql & "  '" & dtTemp.Rows(0)("DO_CODE") & "',"
                ' OU_CODE is resolved inside the insert by a scalar subquery on the pharmacy
                ' table; with no matching pharmacy it is stored as null.
                sSql = sSql & "  (select OU_CODE from pharmacy where PH_CODE='" & dtTemp.Rows(0)("PH_CODE") & "'),"
                sSql = sSql & "  '',"
                ' Priority is fixed to 'L' and US_CODE to an empty string for every request
                ' created here.
                sSql = sSql & "  'L',?,"
                sSql = sSql & " ?, "
                sSql = sSql & " ?,"
                sSql = sSql & " ?,"
                sSql = sSql & " ?,"
                ' DateOfBirth is read as dd/MM/yyyy by ConvertToDate into dtDOB and then
                ' re-rendered with the invariant culture. This keeps the text handed to TO_DATE in
                ' line with its 'dd/MM/yyyy' mask whatever the server's culture settings.
                clsdb.ConvertToDate(objPt.SelectSingleNode("DateOfBirth").InnerText, dtDOB, "dd/MM/yyyy")
                sSql = sSql & " To_DATE('" & dtDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                sSql = sSql & " ?,"
                sSql = sSql & " ?,"
                sSql = sSql & " ?, "
                sSql = sSql & "  '" & dtTemp.Rows(0)("INS_SLNO") & "', ?, "
                sSql = sSql & " ?, "
                sSql = sSql & " '" & dtTemp.Rows(0)("EUC_MHCODE") & "') "
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("ERXREFNO", eRxReferenceNo)
                cmd.Parameters.AddWithValue("PAYERID", objPresc.SelectSingleNode("PayerID").InnerText)
                cmd.Parameters.AddWithValue("CLINICIAN", objPresc.SelectSingleNode("Clinician").InnerText)
                ' Only CR+LF pairs are removed from the member ID; a lone LF or surrounding spaces
                ' are kept.
                cmd.Parameters.AddWithValue("MEMBERID", objPt.SelectSingleNode("MemberID").InnerText.Replace(vbCrLf, ""))
                cmd.Parameters.AddWithValue("EMIRATESID", objPt.SelectSingleNode("EmiratesIDNumber").InnerText)
                ' ParseNumber uses the invariant culture, so "72.5" binds as 72.5, while "72,5" or
                ' an empty Weight throws and rolls back the whole download.
                cmd.Parameters.AddWithValue("WEIGHT", ParseNumber(objPt.SelectSingleNode("Weight").InnerText))
                cmd.Parameters.AddWithValue("FACILITYID", objEnc.SelectSingleNode("FacilityID").InnerText)
                cmd.Parameters.AddWithValue("ENCOUNTERTYPE", ParseNumber(objEnc.SelectSingleNode("Type").InnerText))
                cmd.Parameters.AddWithValue("ERXFILEID", eRxFileID.Trim)
                ' The SENDERID column is filled from the header's ReceiverID element.
                cmd.Parameters.AddWithValue("SENDERID", objHead.SelectSingleNode("ReceiverID").InnerText)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

                ' Flags the upload taken from the first fetched row as downloaded to the pharmacy;
                ' CheckErxPriorReqSend later reads this flag.
                sSql = "  update erxuploadmast set ERC_PHDOWNLOADED='Y' where ERXUPID=" & dtTemp.Rows(0)("ERXUPID")
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

                'Delete Diagnosis
                sSql = " DELETE from ERXPREAUTHDIAGNOSIS Where DR_SLNO='" & DRSLNO & "'"
                ' Clears diagnosis rows already keyed to this DR_SLNO so the inserts below leave
                ' exactly the XML's diagnoses under it.
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

                'Save Diagnosis
                For Each objD As XmlNode In xdoc.SelectNodes("eRx.Request/Prescription/Diagnosis")
                    ' One ERXPREAUTHDIAGNOSIS row is written per Diagnosis element, in document
                    ' order.
                    sSql = "  INSERT INTO ERXPREAUTHDIAGNOSIS ( "
                    sSql = sSql & "   DR_SLNO, DIA_TYPE, DIA_CODE)  "
                    sSql = sSql & "VALUES ( '" & DRSLNO.Trim & "', "
                    ' Type text is trimmed and compared case-sensitively: "Principal" becomes 1,
                    ' while "Secondary", "principal" or any other value becomes 2.
                    sSql = sSql & " " & IIf(objD.SelectSingleNode("Type").InnerText.Trim = "Principal", 1, 2) & ", "
                    sSql = sSql & "?) "
                    cmd.CommandText = sSql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("DIA_CODE", objD.SelectSingleNode("Code").InnerText)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next

                ' Activities are matched to staged lines by ACT_CODE through DataTable.Select; an
                ' activity with no staged match is skipped, and only the first match is used.
                ' Doubling quotes keeps the filter valid: code O'X becomes ACT_CODE='O''X'.
                For Each objAct As XmlNode In xdoc.SelectNodes("eRx.Request/Prescription/Activity")
                    Dim itcode As String = objAct.SelectSingleNode("Code").InnerText
                    sMessage = "ACT_CODE='" & itcode.Replace("'", "''") & "'"
                    Dim foundRows() As DataRow
                    foundRows = dtTemp.Select(sMessage)
                    If foundRows.Length > 0 Then
                        ' Order, quantity, rate, remarks and the dose values come from the matched
                        ' row, while DAYS, the ACT fields and CLINICIAN are bound from the XML.
                        ' The DOSAGE column receives the dosage alias selected as Frequency, and
                        ' VSN_QTY receives the value selected as Dosage. Marker order is DAYS,
                        ' ACT_ID, ACT_TYPE, ACT_CODE, CLINICIAN.
                        sSql = " insert into  PATDRGREQDET(DR_SLNO,DRN_ORDER, IT_CODE,CM_CODE, DRN_QTY, ITN_RATE, DOSAGE, REMARKS, DAYS, VSN_QTY, "
                        sSql = sSql & "ACT_ID, ACT_TYPE, ACT_CODE,CLINICIAN,DDC_MHCODE) "
                        sSql = sSql & " values( "
                        sSql = sSql & " '" & DRSLNO & "',"
                        sSql = sSql & " " & foundRows(0)("VSN_ORDER") & ","
                        sSql = sSql & " '" & foundRows(0)("IT_CODE") & "',"
                        sSql = sSql & " '" & foundRows(0)("CM_CODE") & "',"
                        sSql = sSql & " " & foundRows(0)("TotalQty") & ","
                        sSql = sSql & " " & foundRows(0)("MRP") & ","
                        sSql = sSql & " '" & foundRows(0)("Frequency") & "',"
                        sSql = sSql & " '" & foundRows(0)("Remarks").ToString.Replace("'", "''") & "',"
                        sSql = sSql & " ?,"
                        sSql = sSql & " " & foundRows(0)("Dosage") & ", "
                        sSql = sSql & " ?, "
                        sSql = sSql & " ?, "
                        sSql = sSql & " ?, "
                        sSql = sSql & " ?, "
                        sSql = sSql & " '" & dtTemp.Rows(0)("EUC_MHCODE") & "') "
                        cmd.CommandText = sSql
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("DAYS", ParseNumber(objAct.SelectSingleNode("Duration").InnerText))
                        cmd.Parameters.AddWithValue("ACT_ID", objAct.SelectSingleNode("ID").InnerText)
                        cmd.Parameters.AddWithValue("ACT_TYPE", objAct.SelectSingleNode("Type").InnerText)
                        cmd.Parameters.AddWithValue("ACT_CODE", objAct.SelectSingleNode("Code").InnerText)
                        cmd.Parameters.AddWithValue("CLINICIAN", objPresc.SelectSingleNode("Clinician").InnerText)
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()

                        ' Stamping DR_SLNO on the staged line makes it fail the DR_SLNO IS NULL
                        ' filter, so the same line is not turned into a request twice;
                        ' IseRxDownloaded counts these stamps.
                        sSql = " update ERXUPLOADDETL set DR_SLNO='" & DRSLNO & "' where ERXUPID=" & foundRows(0)("ERXUPID") & " and ACT_CODE='" & foundRows(0)("ACT_CODE") & "'"
                        cmd.CommandText = sSql
                        cmd.ExecuteNonQuery()
                    End If
                Next

                ' Commit comes only after every row and stamp above has been written.
                trans.Commit()
                cn.Close()
                Return DRSLNO
            Else
                Return "NO-DATA"
            End If
        Catch ex As Exception
            ' trans stays Nothing if the failure came before BeginTransaction, such as an XML
            ' parse error, hence the check before Rollback.
            If trans IsNot Nothing Then trans.Rollback()
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            ' Logging reads HttpContext.Current.Request, so this path, like every read of
            ' Session("HoCode"), needs an active HTTP request.
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            ' Failures are returned as text, not thrown; the exception message follows the fixed
            ' prefix directly.
            Return "Failed to Download eRx to Pharmacy." & ex.Message
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stages an eRx that arrives as XML without a local upload. It writes ERXUPLOADMAST (flagged
    ''' ERC_EXTERNAL='Y'), erxDiagnosis and erxuploaddetl rows under a new ERXUPID, which
    ''' UpdateExternalErx later turns into a drug request. Returns the new ERXUPID as text, or a
    ''' text starting "Failed to Download External" on any error.
    ''' </summary>
    Function Save_ExternaleRx_pharmacy(ByVal sMemberId As String, ByVal eRxReferenceNo As String, ByVal sXml As String, ByVal eRxFileID As String) As String
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim c As New SQLDataLayer.AppSettings
        Dim trans As OleDb.OleDbTransaction
        Dim clsdb As ClassDbFunctions
        Dim sSql, sType, sEUCMHCODE, strDoctorRegNo As String
        Dim l_strRoute, l_strFrequency, sMsg As String
        sType = ""

        strDoctorRegNo = ""
        l_strRoute = ""
        sMsg = ""
        l_strFrequency = ""
        Dim xdoc As XmlDocument = New XmlDocument
        clsdb = New ClassDbFunctions
        Try
            xdoc.LoadXml(sXml)
            sEUCMHCODE = c.GetClinicalUser
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            trans = cn.BeginTransaction
            cmd.Transaction = trans

            Dim lngerxupid As Long
            ' The exclusive table lock lasts until Commit or Rollback, so concurrent callers that
            ' take the same lock allocate MAX+1 one at a time. NVL handles an empty table: MAX is
            ' null and null+1 is null, so the first id is 1. With MAX at 41, the next id is 42.
            cmd.CommandText = " LOCK TABLE ERXUPLOADMAST IN EXCLUSIVE MODE "
            cmd.ExecuteNonQuery()
            sSql = " SELECT NVL(MAX(ERXUPID)+1,1)  FROM ERXUPLOADMAST "
            cmd.CommandText = sSql
            lngerxupid = cmd.ExecuteScalar
            Dim objHead As XmlNode = xdoc.SelectNodes("eRx.Request/Header").Item(0)
            Dim objPresc As XmlNode = xdoc.SelectNodes("eRx.Request/Prescription").Item(0)
            Dim objPt As XmlNode = xdoc.SelectNodes("eRx.Request/Prescription/Patient").Item(0)
            Dim objEnc As XmlNode = xdoc.SelectNodes("eRx.Request/Prescription/Encounter").Item(0)
            ' strDoctorRegNo receives the local DO_CODE whose DOC_REGNO equals the Clinician
            ' element; appending "" turns a missing row into an empty string.
            sSql = " Select DO_CODE from DOCTOR where DOC_REGNO=? "
            cmd.CommandText = sSql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("DOC_REGNO", objPresc.SelectSingleNode("Clinician").InnerText.Trim)
            strDoctorRegNo = cmd.ExecuteScalar & ""
            cmd.Parameters.Clear()
            ' Without a local doctor, the site's ECLAIMSETTINGS value for ExternalErxDoctor is
            ' used as DO_CODE. Anything under four characters, such as "123" or a missing setting,
            ' aborts the staging with an exception.
            If strDoctorRegNo.Trim = "" Then
                sSql = " Select PARAMVALUE from ECLAIMSETTINGS where upper(PARAMID)=upper('ExternalErxDoctor') " & _
                        " and ESC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
                cmd.CommandText = sSql
                strDoctorRegNo = cmd.ExecuteScalar & ""
                If strDoctorRegNo.Length < 4 Then
                    Throw New Exception("External eRx Doctor not set in settings.")
                End If
            End If
            ' TRANSDATE and DOB are bound as raw XML text and parsed by the database, so the
            ' header date must match 'dd/MM/yyyy HH24:mi' and the birth date 'dd/MM/yyyy'.
            ' Otherwise the insert fails and everything rolls back.
            sSql = " Insert into erxuploadmast ( "
            sSql = sSql & "ERXUPID, SENDERID, RECEIVERID, TRANSDATE, ERXID, ERXTYPE, PAYERID, CLINICIAN,  "
            sSql = sSql & "MEMBERID, EMIRATESID, DOB, WEIGHT, EMAILID, FACILITYID, ENCOUNTERTYPE, ERXREFNO, DO_CODE,EUC_MHCODE,ERC_EXTERNAL "
            sSql = sSql & ") "
            sSql = sSql & "values ( " & lngerxupid & ","
            sSql = sSql & "?,"
            sSql = sSql & "?,"
            sSql = sSql & "to_date(?,'dd/MM/yyyy HH24:mi'),"
            sSql = sSql & "?,"
            sSql = sSql & "?,"
            sSql = sSql & "?,"
            sSql = sSql & "?,"
            sSql = sSql & "?,"
            sSql = sSql & "?,"
            sSql = sSql & "to_date(?,'dd/MM/yyyy'),"
            sSql = sSql & "?,"
            Dim sEmailId As String
            ' Email is optional. A missing element makes SelectSingleNode return Nothing and
            ' InnerText throw, and the Catch then writes a literal null instead of a ? marker. The
            ' EMAILID parameter is added below only when a value was found, which keeps the
            ' parameter count equal to the marker count.
            Try
                sEmailId = objPt.SelectSingleNode("Email").InnerText
                sSql = sSql & "?,"
            Catch ex As Exception
                sEmailId = Nothing
                sSql = sSql & "null,"
            End Try
            sSql = sSql & "?,"
            sSql = sSql & "?,"
            sSql = sSql & "?,"
            ' DO_CODE, the site code from Session("HoCode") and ERC_EXTERNAL='Y' are written as
            ' literals.
            sSql = sSql & "'" & strDoctorRegNo & "','" & HttpContext.Current.Session("HoCode") & "','Y' "
            sSql = sSql & ") "
            cmd.CommandText = sSql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("SENDERID", objHead.SelectSingleNode("SenderID").InnerText)
            cmd.Parameters.AddWithValue("RECEIVERID", objHead.SelectSingleNode("ReceiverID").InnerText)
            cmd.Parameters.AddWithValue("TRANSDATE", objHead.SelectSingleNode("TransactionDate").InnerText)
            cmd.Parameters.AddWithValue("ERXID", objPresc.SelectSingleNode("ID").InnerText)
            cmd.Parameters.AddWithValue("ERXTYPE", objPresc.SelectSingleNode("Type").InnerText)
            cmd.Parameters.AddWithValue("PAYERID", objPresc.SelectSingleNode("PayerID").InnerText)
            cmd.Parameters.AddWithValue("CLINICIAN", objPresc.SelectSingleNode("Clinician").InnerText)
            cmd.Parameters.AddWithValue("MEMBERID", objPt.SelectSingleNode("MemberID").InnerText)
            cmd.Parameters.AddWithValue("EMIRATESID", objPt.SelectSingleNode("EmiratesIDNumber").InnerText)
            cmd.Parameters.AddWithValue("DOB", objPt.SelectSingleNode("DateOfBirth").InnerText)
            cmd.Parameters.AddWithValue("WEIGHT", ParseNumber(objPt.SelectSingleNode("Weight").InnerText))
            If sEmailId IsNot Nothing Then cmd.Parameters.AddWithValue("EMAILID", sEmailId)
            cmd.Parameters.AddWithValue("FACILITYID", objEnc.SelectSingleNode("FacilityID").InnerText)
            cmd.Parameters.AddWithValue("ENCOUNTERTYPE", ParseNumber(objEnc.SelectSingleNode("Type").InnerText))
            ' The reference number goes through ParseNumber, so it must be numeric text; "00123"
            ' is stored as 123.
            cmd.Parameters.AddWithValue("ERXREFNO", ParseNumber(eRxReferenceNo))
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' Diagnosis types follow the same rule as in Save_eRx_pharmacy ("Principal" is 1,
            ' anything else 2), with rows keyed by the new ERXUPID.
            For Each objD As XmlNode In xdoc.SelectNodes("eRx.Request/Prescription/Diagnosis")
                sSql = " insert into erxDiagnosis(  ERXUPID,DIA_TYPE, DIA_CODE)  "
                sSql = sSql & "VALUES ( " & lngerxupid & ", "
                sSql = sSql & " " & IIf(objD.SelectSingleNode("Type").InnerText.Trim = "Principal", 1, 2) & ", "
                sSql = sSql & "?) "
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("DIA_CODE", objD.SelectSingleNode("Code").InnerText)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next
            ' Each activity's Code is looked up as ITC_DRGCODE among active medicines
            ' (ITC_STATUS='Y') joined to their generic combination. The first match supplies
            ' IT_CODE and the descriptions; with no match those four columns are null, but the
            ' line is still staged.
            For Each objAct As XmlNode In xdoc.SelectNodes("eRx.Request/Prescription/Activity")
                Dim dtTemp As New DataTable
                sSql = " Select A.IT_CODE,A.ITC_DESC,B.CM_CODE,B.CMC_DESC from meddesc A,medgencomb B where "
                sSql = sSql & "    A.CM_CODE=B.CM_CODE "
                sSql = sSql & "    and A.ITC_STATUS='Y' " _
                & "    and A.ITC_DRGCODE=?  "
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("ITC_DRGCODE", objAct.SelectSingleNode("Code").InnerText)
                Using rd As OleDb.OleDbDataReader = cmd.ExecuteReader
                    dtTemp.Load(rd)
                End Using
                cmd.Parameters.Clear()

                sSql = "   insert into erxuploaddetl(ERXUPID, ACT_ID, ACT_TYPE, ACT_CODE, ACT_QTY, ACT_DURATION,  "
                sSql = sSql & "  ACT_REFILLS, ACT_ROUTOFADMIN, ACT_INSTRUCTIONS, FREQ_UNITPERFREQUENCY, FREQ_FREQUENCYVALUE, "
                sSql = sSql & "   FREQ_FREQUENCYTYPE,IT_CODE, ITC_DESC, CM_CODE, CMC_DESC,EDC_MHCODE "
                sSql = sSql & "   ) "
                sSql = sSql & "   values ( " & lngerxupid & ","
                sSql = sSql & " ?, "
                sSql = sSql & " ?, "
                sSql = sSql & " ?, "
                sSql = sSql & " ?, "
                sSql = sSql & " ?, "
                sSql = sSql & " ?, "
                sSql = sSql & " ?, "
                sSql = sSql & " ?, "
                sSql = sSql & " ?, "
                sSql = sSql & " ?, "
                ' The frequency word maps case-insensitively to one letter: "Hour" to H, "Day" to
                ' D, "Week" to W, "Month" to M and "Year" to Y. Any other word, including "Once",
                ' is stored as an empty string.
                Select Case objAct.SelectSingleNode("Frequency").SelectSingleNode("FrequencyType").InnerText.ToUpper
                    Case "HOUR"
                        l_strFrequency = "H"
                    Case "DAY"
                        l_strFrequency = "D"
                    Case "WEEK"
                        l_strFrequency = "W"
                    Case "MONTH"
                        l_strFrequency = "M"
                    Case "YEAR"
                        l_strFrequency = "Y"
                    Case Else
                        l_strFrequency = ""
                End Select
                sSql = sSql & " '" & l_strFrequency & "', "
                If dtTemp.Rows.Count > 0 Then
                    sSql = sSql & " '" & dtTemp.Rows(0)("IT_CODE") & "', "
                    ' ITC_DESC drops apostrophes entirely while CMC_DESC doubles them, so O'Brien
                    ' is stored as OBrien in the first column and as O'Brien in the second.
                    sSql = sSql & " '" & dtTemp.Rows(0)("ITC_DESC").ToString.Replace("'", "") & "', "
                    sSql = sSql & " '" & dtTemp.Rows(0)("CM_CODE") & "', "
                    sSql = sSql & " '" & dtTemp.Rows(0)("CMC_DESC").ToString.Replace("'", "''") & "' "
                Else
                    sSql = sSql & "null,null,null,null"
                End If
                sSql = sSql & ",'" & HttpContext.Current.Session("HoCode") & "'"
                sSql = sSql & "   ) "
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                ' These ten values follow the ten ? markers in column order, from ACT_ID through
                ' FREQ_FREQUENCYVALUE; the frequency type and item fields were already written as
                ' literals.
                cmd.Parameters.AddWithValue("ACT_ID", objAct.SelectSingleNode("ID").InnerText)
                cmd.Parameters.AddWithValue("ACT_TYPE", objAct.SelectSingleNode("Type").InnerText)
                cmd.Parameters.AddWithValue("ACT_CODE", objAct.SelectSingleNode("Code").InnerText)
                cmd.Parameters.AddWithValue("ACT_QTY", ParseNumber(objAct.SelectSingleNode("Quantity").InnerText))
                cmd.Parameters.AddWithValue("ACT_DURATION", ParseNumber(objAct.SelectSingleNode("Duration").InnerText))
                cmd.Parameters.AddWithValue("ACT_REFILLS", ParseNumber(objAct.SelectSingleNode("Refills").InnerText))
                cmd.Parameters.AddWithValue("ACT_ROUTOFADMIN", objAct.SelectSingleNode("RoutOfAdmin").InnerText)
                cmd.Parameters.AddWithValue("ACT_INSTRUCTIONS", objAct.SelectSingleNode("Instructions").InnerText)
                cmd.Parameters.AddWithValue("FREQ_UNITPERFREQUENCY", ParseNumber(objAct.SelectSingleNode("Frequency").SelectSingleNode("UnitPerFrequency").InnerText))
                cmd.Parameters.AddWithValue("FREQ_FREQUENCYVALUE", ParseNumber(objAct.SelectSingleNode("Frequency").SelectSingleNode("FrequencyValue").InnerText))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next
            trans.Commit()
            cn.Close()
            ' The Long id is converted to the String return; for example, 42 becomes "42".
            Return lngerxupid
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Return "Failed to Download External eRx to Pharmacy." & ex.Message
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Creates a drug request from an already staged upload, reading every value from
    ''' ERXUPLOADMAST/ERXUPLOADDETL instead of from XML; this is the second step for uploads staged
    ''' by Save_ExternaleRx_pharmacy. Returns the new DR_SLNO, "NO-DATA" when the upload is
    ''' cancelled or all its lines already carry a DR_SLNO, or a "Failed" text on error.
    ''' </summary>
    Public Function UpdateExternalErx(ByVal sErxUpID As String) As String

        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim c As New SQLDataLayer.AppSettings
        Dim trans As OleDb.OleDbTransaction
        Dim sSql, sMessage, DRSLNO, sEUCMHCODE As String
        Dim strDoctorRegNo As String = ""
        DRSLNO = ""
        sEUCMHCODE = ""
        Dim dtTemp As New DataTable
        sMessage = ""
        Dim xdoc As XmlDocument = New XmlDocument
        Dim clsdb As ClassDbFunctions = New ClassDbFunctions
        Try
            sEUCMHCODE = c.GetClinicalUser
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            trans = cn.BeginTransaction
            cmd.Transaction = trans

            sSql = " SELECT B.ERXUPID,C.IT_CODE,C.CM_CODE,B.PT_NO,B.VSC_SLNO,B.DO_CODE,B.ERC_PHCODE,C.ACT_INSTRUCTIONS REMARKS,'' Frequency, "
            sSql = sSql & "  rownum VSN_ORDER,C.ACT_CODE, C.ACT_QTY TotalQty,'' eRxFileID,   "
            sSql = sSql & "C.ACT_DURATION Period,C.FREQ_UNITPERFREQUENCY Dosage,0 MRP,Decode(C.DR_SLNO,null,'N','Y') Downloaded, B.INS_SLNO INS_SLNO,ERC_PHCODE, "
            sSql = sSql & "PAYERID,CLINICIAN,MEMBERID,EMIRATESID,DOB,WEIGHT,FACILITYID,ENCOUNTERTYPE,INS_SLNO,RECEIVERID,ERXREFNO,c.ACT_ID, c.ACT_TYPE, c.ACT_CODE,B.EUC_MHCODE "
            sSql = sSql & "FROM  ERXUPLOADMAST B, ERXUPLOADDETL C where "
            sSql = sSql & "B.ERXUPID=C.ERXUPID AND     "
            sSql = sSql & "B.CANCELLED='N' AND C.DR_SLNO IS NULL  "
            ' Val turns the id text into a number; non-numeric text becomes 0.
            sSql = sSql & " and B.ERXUPID=" & Val(sErxUpID)
            cmd.CommandText = sSql
            Using rd As OleDb.OleDbDataReader = cmd.ExecuteReader
                dtTemp.Load(rd)
            End Using
            If dtTemp.Rows.Count > 0 Then

                sSql = " Select  gen_med_req_slno(" & Date.Today.Year & ",'" & HttpContext.Current.Session("HoCode") & "') from dual "
                cmd.CommandText = sSql
                DRSLNO = cmd.ExecuteScalar

                ' Every value is written as a literal from the first fetched row. As a result,
                ' ERXFILEID gets the empty constant and DRC_MHCODE comes from Session("HoCode")
                ' rather than EUC_MHCODE. WEIGHT and ENCOUNTERTYPE are pasted unquoted as numbers.
                sSql = " insert into PATDRGREQMST( DR_SLNO,PT_NO,VSC_SLNO, DRD_DATE, PH_CODE, DO_CODE,  OU_CODE, "
                sSql = sSql & "  US_CODE, DRC_PRIORITY,ERXREFNO, PAYERID, CLINICIAN, MEMBERID, EMIRATESID, DOB, WEIGHT, FACILITYID, ENCOUNTERTYPE,INS_SLNO, ERXFILEID,SENDERID,DRC_MHCODE) "
                sSql = sSql & "  values( "
                sSql = sSql & "  '" & DRSLNO & "',"
                sSql = sSql & "  '" & dtTemp.Rows(0)("PT_NO") & "',"
                sSql = sSql & " '" & dtTemp.Rows(0)("VSC_SLNO") & "',"
                sSql = sSql & "  trunc(sysdate),"
                sSql = sSql & "  '" & dtTemp.Rows(0)("ERC_PHCODE") & "',"
                sSql = sSql & "  '" & dtTemp.Rows(0)("DO_CODE") & "',"
                sSql = sSql & "  (select OU_CODE from pharmacy where PH_CODE='" & dtTemp.Rows(0)("ERC_PHCODE") & "'),"
                sSql = sSql & "  '',"
                sSql = sSql & "  'L','" & dtTemp.Rows(0)("ERXREFNO") & "',"
                sSql = sSql & " '" & dtTemp.Rows(0)("PAYERID") & "', "
                sSql = sSql & " '" & dtTemp.Rows(0)("Clinician") & "',"
                sSql = sSql & " '" & dtTemp.Rows(0)("MEMBERID") & "',"
                sSql = sSql & " '" & dtTemp.Rows(0)("EMIRATESID") & "',"
                ' GetDateString renders the stored DOB as dd/MM/yyyy to match the TO_DATE mask.
                sSql = sSql & " to_date('" & clsdb.GetDateString(dtTemp.Rows(0)("DOB"), "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                sSql = sSql & " " & dtTemp.Rows(0)("WEIGHT") & ","
                sSql = sSql & " '" & dtTemp.Rows(0)("FacilityID") & "',"
                sSql = sSql & " " & dtTemp.Rows(0)("ENCOUNTERTYPE") & ", "
                sSql = sSql & "  '" & dtTemp.Rows(0)("INS_SLNO") & "', '" & dtTemp.Rows(0)("eRxFileID") & "', "
                sSql = sSql & " '" & dtTemp.Rows(0)("RECEIVERID") & "','" & HttpContext.Current.Session("HoCode") & "') "
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

                ' Sets the downloaded flag on the upload, the same flag CheckErxPriorReqSend
                ' reads.
                sSql = "  update erxuploadmast set ERC_PHDOWNLOADED='Y' where ERXUPID=" & dtTemp.Rows(0)("ERXUPID")
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

                'Delete Diagnosis
                sSql = " DELETE from ERXPREAUTHDIAGNOSIS Where DR_SLNO='" & DRSLNO & "'"
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()
                'Save Diagnosis

                sSql = "  INSERT INTO ERXPREAUTHDIAGNOSIS ( "
                ' Diagnoses are copied server-side from erxdiagnosis for the same upload, so none
                ' are needed from the caller.
                sSql = sSql & "   DR_SLNO, DIA_TYPE, DIA_CODE)  "
                sSql = sSql & "Select  '" & DRSLNO & "',DIA_TYPE,DIA_CODE from erxdiagnosis where ERXUPID=" & dtTemp.Rows(0)("ERXUPID")
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

                ' Select() with no filter returns every fetched row, so every open staged line
                ' becomes a detail row. Save_eRx_pharmacy, by contrast, writes only lines matched
                ' by an XML activity. DAYS comes from ACT_DURATION and VSN_QTY from
                ' FREQ_UNITPERFREQUENCY.
                For Each foundRows As DataRow In dtTemp.Select
                    sSql = " insert into  PATDRGREQDET(DR_SLNO,DRN_ORDER, IT_CODE,CM_CODE, DRN_QTY, ITN_RATE, DOSAGE, REMARKS, DAYS, VSN_QTY, "
                    sSql = sSql & "ACT_ID, ACT_TYPE, ACT_CODE,CLINICIAN,DDC_MHCODE) "
                    sSql = sSql & " values( "
                    sSql = sSql & " '" & DRSLNO & "',"
                    sSql = sSql & " " & foundRows("VSN_ORDER") & ","
                    sSql = sSql & " '" & foundRows("IT_CODE") & "',"
                    sSql = sSql & " '" & foundRows("CM_CODE") & "',"
                    sSql = sSql & " " & foundRows("TotalQty") & ","
                    sSql = sSql & " " & foundRows("MRP") & ","
                    sSql = sSql & " '" & foundRows("Frequency") & "',"
                    sSql = sSql & " '" & foundRows("Remarks").ToString.Replace("'", "''") & "',"
                    sSql = sSql & " " & foundRows("Period") & ","
                    sSql = sSql & " " & foundRows("Dosage") & ", "
                    sSql = sSql & " '" & foundRows("ACT_ID") & "', "
                    sSql = sSql & " '" & foundRows("ACT_TYPE") & "', "
                    sSql = sSql & " '" & foundRows("ACT_CODE") & "', "
                    sSql = sSql & " '" & foundRows("Clinician") & "','" & HttpContext.Current.Session("HoCode") & "') "
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()

                    ' Uses the same stamping as Save_eRx_pharmacy, so the line is excluded from
                    ' later downloads.
                    sSql = " update ERXUPLOADDETL set DR_SLNO='" & DRSLNO & "' where ERXUPID=" & foundRows("ERXUPID") & " and ACT_CODE='" & foundRows("ACT_CODE") & "'"
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()
                Next
                trans.Commit()
                cn.Close()
                Return DRSLNO
            Else
                Return "NO-DATA"
            End If
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Return "Failed to Download eRx to Pharmacy." & ex.Message
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function


#End Region

#Region "Create eRx Upload File"
    ''' <summary>
    ''' Stages a local consult's prescription for upload. It writes one ERXUPLOADMAST row under a
    ''' new ERXUPID, at most one diagnosis (the first principal one), and one ERXUPLOADDETL row per
    ''' prescription line with a drug code. Finally it links the consult's OPMEDICINEPRESC rows to
    ''' the upload and neRxRefNo. Returns True, or throws a wrapped exception after rolling back.
    ''' </summary>
    Function SaveERxUpload(ByVal _PatientDto As PatientDto, ByRef _opConsultDto As OpConsultDto, ByVal _HospitalDto As HospitalDto, sEnvironment As String, ByVal neRxRefNo As Int64, ByVal eRxUploadId As String, ByVal sFileName As String) As Boolean
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction
        Dim _diaLevel As Integer
        Dim _dtDiagnosis As New DataTable
        Dim _DiagnosisDAL As New DiagnosisDAL
        Dim _dtPrescription As New DataTable
        Dim _prescriptionDAL As New PrescriptionDAL
        Dim _crit As New Criteria
        Dim _insuranceDto As New InsuranceDto
        Dim _insuranceDAL As New InsuranceDAL
        Dim _doctorDto As New DoctorDto
        Dim _doctorDAL As New DoctorDAL
        Dim _patientInfoDto As New PatientDto
        Dim _PatientDAL As New PatientDAL
        Dim sSql As String = ""
        Try

            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' The prefix is read before the transaction starts and is used for the OPMEDICINEPRESC
            ' update at the end.
            sClinicalUser = c.GetClinicalUser
            trans = cn.BeginTransaction
            cmd.Transaction = trans

            ' Insurance is loaded only for insured consults; otherwise _insuranceDto stays a new
            ' empty InsuranceDto, and every later read of it sits behind the same InsuranceSlNo
            ' check.
            If _opConsultDto.InsuranceSlNo.Trim.Length > 0 Then
                _insuranceDto = _insuranceDAL.GetInsurancesByInsSlNo(_opConsultDto.InsuranceSlNo)
            End If

            _crit.Clear()
            _crit.Add("DoCode", "=", _opConsultDto.DoctorCode(), "")
            ' ElementAtOrDefault(0) yields Nothing when no doctor or patient matches, which raises
            ' an exception when DocRegNo or PtEmail is read below.
            _doctorDto = _doctorDAL.GetDoctor(_crit).ElementAtOrDefault(0)

            _crit.Clear()
            _crit.Add("PtNo", "=", _opConsultDto.PatientNo, "")
            _patientInfoDto = _PatientDAL.GetPatient(_crit).ElementAtOrDefault(0)

            ' Diagnoses and prescription lines are loaded before the table lock is taken, which
            ' keeps the lock window limited to the writes below.
            _dtDiagnosis = _DiagnosisDAL.LoadDiagnosis(_opConsultDto.PatientNo, _opConsultDto.OpnKey, "", "")
            _dtPrescription = _prescriptionDAL.LoadPrescription(_opConsultDto.OpnKey, "N", "", "", "")

            Dim eRxFileID As String = ""
            Dim eRxSender As String = ""
            Dim eRxReceiver As String = ""
            Dim eRxPayerID As String = ""
            Dim eRxEmailID As String = ""
            Dim eRxMemberID As String = ""
            Dim eRxType As Integer = 1
            Dim RECEIVERPHARMACY As String = ""

            Dim lngerxupid As Long
            ' Uses the same locked MAX+1 allocation as Save_ExternaleRx_pharmacy, so an empty
            ' table yields 1.
            cmd.CommandText = " LOCK TABLE ERXUPLOADMAST IN EXCLUSIVE MODE "
            cmd.ExecuteNonQuery()
            sSql = " SELECT NVL(MAX(ERXUPID)+1,1)  FROM ERXUPLOADMAST "
            cmd.CommandText = sSql
            lngerxupid = cmd.ExecuteScalar

            ' Receiver priority is the TPA receiver ID, else the insurance receiver ID, else
            ' empty; an uninsured consult uses the fixed receiver literal instead.
            ' GenDHAEPrescriptionXML applies the same choice to the XML header.
            If _opConsultDto.InsuranceSlNo.Trim.Length > 0 Then
                If _insuranceDto.TPAReceiverID.Trim.Length > 0 Then
                    eRxReceiver = _insuranceDto.TPAReceiverID
                ElseIf _insuranceDto.InsuranceReceiverID.Trim.Length > 0 Then
                    eRxReceiver = _insuranceDto.InsuranceReceiverID
                End If
            Else
                eRxReceiver = "DHA"
            End If

            ' The ERXID column receives eRxUploadId and ERXTYPE receives the text "eRxRequest".
            ' IsFileUploaded later finds this upload by matching an authorization reply's ID
            ' against ERXID.
            eRxFileID = eRxUploadId
            eRxSender = "eRxRequest"

            If _patientInfoDto.PtEmail.Trim.Length > 0 Then
                eRxEmailID = _patientInfoDto.PtEmail.Trim
            End If


            ' Payer priority is insurance payer ID, then policy payer ID, then "SelfPay". The
            ' member ID falls back to the policy number, which may be blank, and uninsured
            ' consults get an empty member ID. The XML writer, by contrast, writes "SelfPay" as
            ' MemberID when both IDs are blank.
            If _opConsultDto.InsuranceSlNo.Trim.Length > 0 Then
                If _insuranceDto.InsurancePayerID.Trim.Length > 0 Then
                    eRxPayerID = _insuranceDto.InsurancePayerID.Trim
                ElseIf _insuranceDto.PolicyPayerID.Trim.Length > 0 Then
                    eRxPayerID = _insuranceDto.PolicyPayerID.Trim
                Else
                    eRxPayerID = "SelfPay"
                End If

                If _insuranceDto.InsuranceMemberID.Trim.Length > 0 Then
                    eRxMemberID = _insuranceDto.InsuranceMemberID
                Else
                    eRxMemberID = _insuranceDto.PolicyNumber
                End If
            Else
                eRxPayerID = "SelfPay"
                eRxMemberID = ""
            End If

            ' Rows(0) requires at least one prescription line. The receiving pharmacy is taken
            ' from the first line only, and a null code leaves it empty.
            If Not IsDBNull(_dtPrescription.Rows(0)("PharmacyCode")) Then RECEIVERPHARMACY = _dtPrescription.Rows(0)("PharmacyCode")

            sSql = " INSERT INTO ERXUPLOADMAST ( "
            sSql = sSql & "   ERXUPID, SENDERID, RECEIVERID,  "
            sSql = sSql & "   TRANSDATE, ERXID, ERXTYPE,  "
            sSql = sSql & "   PAYERID, CLINICIAN, MEMBERID,  "
            sSql = sSql & "   EMIRATESID, DOB, WEIGHT,  "
            sSql = sSql & "   EMAILID, FACILITYID, ENCOUNTERTYPE,  "
            sSql = sSql & "   ERXREFNO, "
            sSql = sSql & "   PT_NO, DO_CODE, OPN_KEY, VSC_SLNO, INS_SLNO, ERC_PHCODE, ERXUP_FILENAME,EUC_MHCODE) "
            sSql = sSql & " VALUES (" & lngerxupid & ", "
            sSql = sSql & " '" & _HospitalDto.HospitalSenderID & "', "
            sSql = sSql & "'" & eRxReceiver & "', "
            sSql = sSql & " SYSDATE, "
            sSql = sSql & " '" & eRxFileID & "', "
            sSql = sSql & " '" & eRxSender & "', "
            sSql = sSql & " '" & eRxPayerID & "', "
            sSql = sSql & " '" & _doctorDto.DocRegNo.Trim & "', "
            sSql = sSql & " '" & eRxMemberID & "', "
            ' A blank civil card number is replaced in the EMIRATESID column by a fixed literal,
            ' the same literal the XML writer uses.
            sSql = sSql & " '" & IIf(_patientInfoDto.PtCivilCardNo.Trim.Length > 0, _patientInfoDto.PtCivilCardNo.Trim, "999-9999-9999999-9") & "', "
            sSql = sSql & " TO_DATE( '" & _patientInfoDto.PtDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
            ' GetPatientLastWeight runs on its own connection, outside this transaction. It
            ' returns 0 when no positive weight is recorded, in which case the column receives 0.
            sSql = sSql & " " & GetPatientLastWeight(_patientInfoDto.PtNo) & " , "
            sSql = sSql & " '" & eRxEmailID.Replace("'", "''") & "', "
            sSql = sSql & " '" & _HospitalDto.HospitalSenderID & "', "
            sSql = sSql & " " & eRxType & ", "
            sSql = sSql & " " & neRxRefNo & " , "
            sSql = sSql & " '" & _patientInfoDto.PtNo.Trim & "', "
            sSql = sSql & " '" & _doctorDto.DoCode.Trim & "', "
            sSql = sSql & " " & _opConsultDto.OpnKey & ", "
            sSql = sSql & " '" & _opConsultDto.VisitSlNo & "', "
            If _opConsultDto.InsuranceSlNo.Trim.Length > 0 Then
                sSql = sSql & " '" & _insuranceDto.InsuranceSerialNo.Trim & "',  "
            Else
                sSql = sSql & " '', "
            End If
            sSql = sSql & " '" & RECEIVERPHARMACY & "', "
            sSql = sSql & "'" & sFileName.Trim & "','" & HttpContext.Current.Session("HoCode") & "') "
            cmd.CommandText = sSql

            cmd.ExecuteNonQuery()


            ' insert diagnosis
            sSql = " DELETE FROM  ERXDIAGNOSIS WHERE ERXUPID= " & lngerxupid
            ' Removes any diagnosis rows already under this ERXUPID before the insert below.
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()

            Dim sItemCode As String = ""
            ' Only the first ICD_LEVEL = 1 row is staged, with DIA_TYPE 1. Secondary diagnoses are
            ' not staged, and with no level-1 diagnosis no diagnosis row is written.
            If _dtDiagnosis.Select("ICD_LEVEL = 1").Length > 0 Then
                If Not IsDBNull(_dtDiagnosis.Select("ICD_LEVEL = 1")(0)("ICD_LEVEL")) Then _diaLevel = _dtDiagnosis.Select("ICD_LEVEL = 1")(0)("ICD_LEVEL")
                If Not IsDBNull(_dtDiagnosis.Select("ICD_LEVEL = 1")(0)("ICD_CODE")) Then sItemCode = _dtDiagnosis.Select("ICD_LEVEL = 1")(0)("ICD_CODE").ToString.Trim
                sSql = " INSERT INTO ERXDIAGNOSIS  "
                sSql = sSql & " (ERXUPID, DIA_TYPE, DIA_CODE)  "
                sSql = sSql & "VALUES ( " & lngerxupid & ", "
                sSql = sSql & " " & _diaLevel & ", "
                sSql = sSql & " '" & sItemCode.Trim & "')"
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

            End If

            Dim sNotes As String = ""
            Dim dcHours As Double = 0
            Dim sPeriodType As String = ""
            ' dcMultiDosageQty is an Integer, so a fractional dose quantity is rounded on
            ' assignment using banker's rounding (2.5 becomes 2, 3.5 becomes 4). lngOpActslno is
            ' the activity type 5, matching the Type the XML writer uses.
            Dim dcMultiDosageQty As Integer = 1
            Dim lngOpActslno As Integer = 5

            Dim sItActID As String = ""
            Dim nCount As Integer = 0

            ' Lines without a drug code are left out of the upload, just as they are left out of
            ' the XML.
            For Each dr As DataRow In _dtPrescription.Select("MedicineDrugCode is Not Null")
                nCount = nCount + 1
                sNotes = dr("Slno") & "OK" & _opConsultDto.OpnKey
                ' DosageQty is preferred; when it is null, multidosageqty is used.
                If IsDBNull(dr("DosageQty")) = True Then
                    dcMultiDosageQty = dr("multidosageqty")
                Else
                    dcMultiDosageQty = dr("DosageQty")
                End If
                ' dcHours holds the duration in days. H divides Period by 24 (12 gives 0.5), D
                ' keeps it, W multiplies by 7 (2 gives 14), M by 30 and Y by 365; any other type
                ' keeps Period as is.
                Select Case dr("PeriodType")
                    Case "H"
                        dcHours = dr("Period") / 24
                    Case "D"
                        dcHours = dr("Period")
                    Case "W"
                        dcHours = dr("Period") * 7
                    Case "M"
                        dcHours = dr("Period") * 30
                    Case "Y"
                        dcHours = dr("Period") * 365
                    Case Else
                        dcHours = dr("Period")
                End Select

                ' Activity IDs are the upload id, "ACT" and a running count; for upload 42 they
                ' are 42ACT1, 42ACT2 and so on.
                sItActID = lngerxupid & "ACT" & nCount


                sSql = " INSERT INTO ERXUPLOADDETL ( "
                sSql = sSql & "   ERXUPID, ACT_ID, ACT_TYPE,  "
                sSql = sSql & "   ACT_CODE, ACT_QTY, ACT_DURATION,  "
                sSql = sSql & "   ACT_REFILLS, ACT_ROUTOFADMIN, ACT_INSTRUCTIONS,  "
                sSql = sSql & "   FREQ_UNITPERFREQUENCY, FREQ_FREQUENCYVALUE, FREQ_FREQUENCYTYPE,  "
                sSql = sSql & "   IT_CODE, ITC_DESC, CM_CODE, CMC_DESC,EDC_MHCODE) "
                sSql = sSql & "VALUES ( " & lngerxupid & ", "
                sSql = sSql & " '" & sItActID & "', "
                sSql = sSql & " " & lngOpActslno & ", "
                sSql = sSql & " '" & IIf(IsDBNull(dr("MedicineDrugCode")), "", dr("MedicineDrugCode")) & "', "
                sSql = sSql & " " & IIf(IsDBNull(dr("Total_Qty")), 0, dr("Total_Qty")) & ", "
                sSql = sSql & " " & dcHours & ", "
                sSql = sSql & " 0, "
                sSql = sSql & " '" & IIf(IsDBNull(dr("ROA_CODE")), "", dr("ROA_CODE")) & "', "
                sSql = sSql & " '" & IIf(IsDBNull(dr("Remarks")), "", dr("Remarks")).ToString.Replace("'", "''") & "', "
                ' Val keeps the leading number of the dosage text, so "1.5 tab" gives 1.5; a null
                ' dosage writes 0.
                sSql = sSql & " " & IIf(IsDBNull(dr("Dosage")), 0, Val(dr("Dosage"))) & ", "
                sSql = sSql & " " & IIf(IsDBNull(dcMultiDosageQty), 0, dcMultiDosageQty) & ", "
                ' FREQ_FREQUENCYTYPE stores the raw PeriodType letter, not the word the XML writer
                ' emits.
                sSql = sSql & " '" & dr("PeriodType") & "',  "
                sSql = sSql & " '" & dr("ItemCode") & "',  "
                sSql = sSql & " '" & dr("MedicineName").ToString.Replace("'", "''") & "',  "
                sSql = sSql & " '" & dr("GenericCode") & "',  "
                sSql = sSql & " '" & dr("GenericName").ToString.Replace("'", "''") & "','" & HttpContext.Current.Session("HoCode") & "')  "
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()


            Next


            ' update prescription
            sSql = " UPDATE  " & sClinicalUser & "OPMEDICINEPRESC  "
            ' Linking the consult's prescription rows to the upload and reference number is the
            ' step that CancelUploadedeRx later undoes by blanking both columns.
            sSql = sSql & " SET ERXUPID= " & lngerxupid & ", ERXREFNO='" & neRxRefNo.ToString().Trim & "' "
            sSql = sSql & " WHERE OPN_KEY= " & _opConsultDto.OpnKey
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()

            trans.Commit()
            cn.Close()

            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            ' Unlike the pharmacy download methods, this method throws on failure, keeping the
            ' original exception as InnerException.
            Throw New Exception("Failed to Load SaveERxUpload", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes the eRx request XML for a consult to FileName and returns the file's text.
    ''' eRxUploadId is set ByRef to the Prescription/ID written, which a caller can pass to
    ''' SaveERxUpload. With eRxCancel, the ID is the ERXID already stored for the consult's
    ''' reference number and the Type is eRxCancellation. The method only reads from the database,
    ''' so no transaction is used.
    ''' </summary>
    Function GenDHAEPrescriptionXML(ByVal _PatientDto As PatientDto, ByRef _opConsultDto As OpConsultDto, ByVal _HospitalDto As HospitalDto, FileName As String, sEnvironment As String, ByRef eRxUploadId As String, Optional eRxCancel As Boolean = False) As String
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim _dtDiagnosis As New DataTable
        Dim _DiagnosisDAL As New DiagnosisDAL
        Dim _dtPrescription As New DataTable
        Dim _prescriptionDAL As New PrescriptionDAL
        Dim _crit As New Criteria
        Dim sErxRefNo As String = ""
        Dim sErxResonseID As String = ""
        Dim _insuranceDto As New InsuranceDto
        Dim _insuranceDAL As New InsuranceDAL
        Dim _doctorDto As New DoctorDto
        Dim _doctorDAL As New DoctorDAL
        Dim _patientInfoDto As New PatientDto
        Dim _PatientDAL As New PatientDAL
        Dim sSql As String = ""
        Try

            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sClinicalUser = c.GetClinicalUser

            ' Unlike SaveERxUpload, this method fetches insurance even when InsuranceSlNo is blank
            ' and reads its payer and member fields without that check.
            _insuranceDto = _insuranceDAL.GetInsurancesByInsSlNo(_opConsultDto.InsuranceSlNo)

            _crit.Clear()
            _crit.Add("DoCode", "=", _opConsultDto.DoctorCode(), "")
            _doctorDto = _doctorDAL.GetDoctor(_crit).ElementAtOrDefault(0)

            _crit.Clear()
            _crit.Add("PtNo", "=", _opConsultDto.PatientNo, "")
            _patientInfoDto = _PatientDAL.GetPatient(_crit).ElementAtOrDefault(0)

            _dtDiagnosis = _DiagnosisDAL.LoadDiagnosis(_opConsultDto.PatientNo, _opConsultDto.OpnKey, "", "")


            Dim ms As New MemoryStream
            Dim eRxReceiver As String = ""
            Dim sErxUpID As String = ""
            Dim eRxPayerID As String = ""

            Dim xmlSettings As New XmlWriterSettings()
            xmlSettings.Indent = True

            ' Any file left at FileName is deleted before the writer creates a new one.
            If File.Exists(FileName) Then
                Kill(FileName)
            End If

            _dtPrescription = _prescriptionDAL.LoadPrescription(_opConsultDto.OpnKey, "N", "", "", "")

            ' Builds the error text used when no line has a drug code. It names the first uncoded
            ' line's MedicineName when any line has a medicine name, otherwise its
            ' ExternalMedicine; a null name leaves just " has no Drug code".
            Dim sOnlyExtAuth As String = ""
            If _dtPrescription.Select("MedicineDrugCode is Null").Length > 0 Then
                Dim dr1 As DataRow = _dtPrescription.Select("MedicineDrugCode is Null").FirstOrDefault()
                If _dtPrescription.Select("MedicineName is Not Null").Length > 0 Then
                    sOnlyExtAuth = "" & dr1("MedicineName") & " has no Drug code"
                ElseIf _dtPrescription.Select("ExternalMedicine is Not Null").Length > 0 Then
                    sOnlyExtAuth = "" & dr1("ExternalMedicine") & " has no Drug code"
                End If
            End If
            ' With at least one coded line, uncoded lines are silently left out of the XML; with
            ' none, the method logs and throws the text above. The first line's reference number
            ' is used to look up the ERXID of an earlier upload, which is needed only for
            ' cancellation.
            If _dtPrescription.Select("MedicineDrugCode is Not Null").Length > 0 Then
                sErxRefNo = _dtPrescription.Rows(0)("ERXREFNO") & ""
                If sErxRefNo.Length > 0 Then
                    sSql = "Select ERXID from ERXUPLOADMAST where ERXREFNO='" & sErxRefNo & "'"
                    cmd.CommandText = sSql
                    sErxResonseID = cmd.ExecuteScalar

                End If
            Else
                ' The message is logged here and again, with context, by the outer Catch.
                c.SaveTextToFile(sOnlyExtAuth, Nothing, "", "")
                Throw New Exception(sOnlyExtAuth)

            End If

            Using writer As XmlWriter = XmlWriter.Create(FileName, xmlSettings)
                writer.WriteStartDocument()
                ' Elements are written under the same paths that Save_eRx_pharmacy and
                ' Save_ExternaleRx_pharmacy read: Header, then Prescription with Patient,
                ' Encounter, Diagnosis and Activity children.
                writer.WriteStartElement("eRx.Request")

                ' /WriteStartElement(Header)
                writer.WriteStartElement("Header")
                writer.WriteElementString("SenderID", _HospitalDto.HospitalSenderID)
                ' ReceiverID follows the same priority as in SaveERxUpload: the TPA receiver, then
                ' the insurance receiver, else empty for insured consults, and the fixed receiver
                ' literal for uninsured ones.
                If _opConsultDto.InsuranceSlNo.Trim.Length > 0 Then
                    If _insuranceDto.TPAReceiverID.Trim.Length > 0 Then
                        eRxReceiver = _insuranceDto.TPAReceiverID
                    ElseIf _insuranceDto.InsuranceReceiverID.Trim.Length > 0 Then
                        eRxReceiver = _insuranceDto.InsuranceReceiverID
                    End If


                    writer.WriteElementString("ReceiverID", eRxReceiver)
                Else
                    writer.WriteElementString("ReceiverID", "DHA")
                End If

                ' RecordCount is 1 because each file holds one prescription, and DispositionFlag
                ' carries sEnvironment unchanged.
                writer.WriteElementString("TransactionDate", Format(Date.Now, "dd/MM/yyyy HH:mm"))
                writer.WriteElementString("RecordCount", 1)
                writer.WriteElementString("DispositionFlag", sEnvironment)
                writer.WriteEndElement()

                ' /WriteStartElement(Prescription)
                writer.WriteStartElement("Prescription")
                ' A new request ID is built from the consult key, the visit serial and a 14-digit
                ' timestamp. For example, OpnKey 5531 and visit V12 give OK5531VSV12_ followed by
                ' yyyyMMddHHmmss, and the timestamp keeps repeated sends for the same visit
                ' distinct.
                If eRxCancel Then
                    sErxUpID = sErxResonseID
                    eRxUploadId = sErxResonseID
                Else
                    sErxUpID = "OK" & _opConsultDto.OpnKey & "VS" & _opConsultDto.VisitSlNo.Trim() & "_" & Date.Now.ToString("yyyyMMddHHmmss")
                    eRxUploadId = sErxUpID
                End If
                writer.WriteElementString("ID", sErxUpID)
                If eRxCancel Then
                    writer.WriteElementString("Type", "eRxCancellation")
                Else
                    writer.WriteElementString("Type", "eRxRequest")
                End If


                ' Payer priority is insurance payer ID, then policy payer ID, then "SelfPay".
                If _insuranceDto.InsurancePayerID.Trim.Length > 0 Then
                    eRxPayerID = _insuranceDto.InsurancePayerID.Trim
                ElseIf _insuranceDto.PolicyPayerID.Trim.Length > 0 Then
                    eRxPayerID = _insuranceDto.PolicyPayerID.Trim
                Else
                    eRxPayerID = "SelfPay"
                End If
                writer.WriteElementString("PayerID", eRxPayerID)
                writer.WriteElementString("Clinician", _doctorDto.DocRegNo)

                ' /WriteStartElement(Patient)
                writer.WriteStartElement("Patient")
                ' MemberID falls back from the insurance member ID to the policy number and
                ' finally to "SelfPay".
                If _insuranceDto.InsuranceMemberID.Trim.Length > 0 Then
                    writer.WriteElementString("MemberID", _insuranceDto.InsuranceMemberID)
                ElseIf _insuranceDto.PolicyNumber.Trim.Length > 0 Then
                    writer.WriteElementString("MemberID", _insuranceDto.PolicyNumber)
                Else
                    writer.WriteElementString("MemberID", "SelfPay")
                End If
                writer.WriteElementString("EmiratesIDNumber", IIf(_patientInfoDto.PtCivilCardNo.Trim.Length > 0, _patientInfoDto.PtCivilCardNo.Trim, "999-9999-9999999-9"))
                writer.WriteElementString("DateOfBirth", _patientInfoDto.PtDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                ' Math.Round to 0 digits rounds halves to even, so 72.5 gives 72 and 73.5 gives
                ' 74.
                writer.WriteElementString("Weight", Math.Round(GetPatientLastWeight(_patientInfoDto.PtNo), 0))
                If _patientInfoDto.PtEmail.Trim.Length > 0 Then
                    writer.WriteElementString("Email", _patientInfoDto.PtEmail)
                End If
                writer.WriteEndElement()

                ' /WriteStartElement(Encounter)
                writer.WriteStartElement("Encounter")
                writer.WriteElementString("FacilityID", _HospitalDto.HospitalSenderID)
                ' Encounter type is fixed at 1, matching ENCOUNTERTYPE in SaveERxUpload.
                writer.WriteElementString("Type", 1)
                writer.WriteEndElement()

                ' Diagnoses are sorted by ICD_LEVEL, so the principal one comes first. Level 1
                ' writes Principal, level 2 Secondary and any other level Admitting; a null code
                ' omits the Code element.
                For Each dr As DataRow In _dtDiagnosis.Select("", "ICD_LEVEL")

                    ' /WriteStartElement(Diagnosis)
                    writer.WriteStartElement("Diagnosis")
                    writer.WriteElementString("Type", IIf(dr("ICD_LEVEL") = 1, "Principal", (IIf(dr("ICD_LEVEL") = 2, "Secondary", "Admitting"))))
                    If Not IsDBNull(dr("ICD_CODE")) Then
                        writer.WriteElementString("Code", dr("ICD_CODE").ToString().Trim)
                    End If
                    writer.WriteEndElement()
                Next


                Dim dcHours As Double = 0
                Dim sPeriodType As String = ""
                Dim dcMultiDosageQty As Integer = 1


                Dim sItActID As String = ""

                For Each dr As DataRow In _dtPrescription.Select("MedicineDrugCode is Not Null")

                    ' /WriteStartElement(Activity)
                    writer.WriteStartElement("Activity")

                    ' The activity ID is the line's Slno, "OK" and the consult key; for example,
                    ' Slno 3 and OpnKey 5531 give 3OK5531.
                    Dim sNotes As String = dr("Slno") & "OK" & _opConsultDto.OpnKey

                    sItActID = sNotes
                    writer.WriteElementString("ID", sItActID)
                    writer.WriteElementString("Start", _opConsultDto.ConsultStartTime.ToString("dd/MM/yyyy HH:mm", System.Globalization.CultureInfo.InvariantCulture))

                    writer.WriteElementString("Type", 5)
                    writer.WriteElementString("Code", IIf(IsDBNull(dr("MedicineDrugCode")), "", Trim(dr("MedicineDrugCode"))))
                    writer.WriteElementString("Quantity", IIf(IsDBNull(dr("Total_Qty")), 0, dr("Total_Qty")))
                    ' DosageQty is preferred, else multidosageqty, with null becoming 0.
                    If IsDBNull(dr("DosageQty")) = True Then
                        dcMultiDosageQty = IIf(IsDBNull(dr("multidosageqty")), 0, dr("multidosageqty"))
                    Else
                        dcMultiDosageQty = IIf(IsDBNull(dr("DosageQty")), 0, dr("DosageQty"))
                    End If
                    ' Duration is converted to days as in SaveERxUpload, and FrequencyType gets a
                    ' word. For daily lines where Dosage is below dcMultiDosageQty, FrequencyValue
                    ' becomes Int(24 / dcMultiDosageQty) with type Hour: Dosage 1 and quantity 3
                    ' give 8 Hour, while Dosage 2 and quantity 2 stay 2 Day. Monthly lines report
                    ' Day, and any unlisted type reports Once.
                    Select Case dr("PeriodType")
                        Case "H"
                            dcHours = dr("Period") / 24
                            sPeriodType = "Hour"
                        Case "D"
                            dcHours = dr("Period")
                            sPeriodType = "Day"
                            If dr("Dosage") < dcMultiDosageQty Then
                                dcMultiDosageQty = Int(24 / dcMultiDosageQty)
                                sPeriodType = "Hour"
                            End If

                        Case "W"
                            dcHours = dr("Period") * 7
                            sPeriodType = "Week"
                        Case "M"
                            dcHours = dr("Period") * 30
                            sPeriodType = "Day"
                        Case "Y"
                            dcHours = dr("Period") * 365
                            sPeriodType = "Year"
                        Case Else
                            dcHours = dr("Period")
                            sPeriodType = "Once"
                    End Select
                    writer.WriteElementString("Duration", dcHours)

                    writer.WriteElementString("Refills", 0)
                    writer.WriteElementString("RoutOfAdmin", IIf(IsDBNull(dr("ROA_CODE")), "", dr("ROA_CODE")))
                    writer.WriteElementString("Instructions", IIf(IsDBNull(dr("Remarks")), "", dr("Remarks")))

                    ' /WriteStartElement(Frequency)
                    writer.WriteStartElement("Frequency")
                    writer.WriteElementString("UnitPerFrequency", IIf(IsDBNull(dr("Dosage")), 0, Val(dr("Dosage"))))
                    writer.WriteElementString("FrequencyValue", IIf(IsDBNull(dcMultiDosageQty), 0, dcMultiDosageQty))
                    writer.WriteElementString("FrequencyType", sPeriodType)

                    writer.WriteEndElement()

                    writer.WriteEndElement()
                Next
                writer.WriteEndElement()
                ' Closing the writer here flushes the document to disk before File.ReadAllText
                ' reads it back; the Using block's later dispose then has nothing left to do.
                cn.Close()
                writer.Close()
                Dim sValue As String = ""
                sValue = File.ReadAllText(FileName)
                Return sValue

            End Using

        Catch ex As Exception
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            ' Only the message is carried into the new exception; the log entry above holds the
            ' full exception.
            Throw New Exception(ex.Message)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the patient's most recent positive weight from NURSE_ASSESSMENT, taking rows at the
    ''' latest ENT_DATE with a weight above 0. With no such row, ExecuteScalar gives Nothing, which
    ''' converts to 0. When several rows share that date, the first one returned is used.
    ''' </summary>
    Function GetPatientLastWeight(ByVal PatientNo As String) As Double
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim iPatientWeight As Double = 0
        Dim sSql As String = ""
        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            sClinicalUser = c.GetClinicalUser
            cmd.Connection = cn
            sSql = " select NVL(OPN_WEIGHT,0) OPN_WEIGHT "
            sSql = sSql & "from " & sClinicalUser & "NURSE_ASSESSMENT "
            sSql = sSql & "where  OPN_WEIGHT > 0 and PT_NO='" & PatientNo & "' "
            sSql = sSql & "And ENT_DATE IN "
            sSql = sSql & "(SELECT MAX(ENT_DATE) from " & sClinicalUser & "NURSE_ASSESSMENT   where  OPN_WEIGHT > 0 and PT_NO='" & PatientNo & "') "
            cmd.CommandText = sSql
            iPatientWeight = cmd.ExecuteScalar
            cn.Close()
            Return iPatientWeight
        Catch ex As Exception
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load GetPatientLastWeight", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' COUNT(B.DR_SLNO) counts only staged lines already stamped with a request serial, so the
    ''' result is True once any line of the reference has been turned into a drug request. For
    ''' example, three lines with one stamped give a count of 1 and True.
    ''' </summary>
    Function IseRxDownloaded(ByVal eRxRefNo As String) As Boolean
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim iCount As Integer = 0
        Dim sSql As String = ""
        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            sClinicalUser = c.GetClinicalUser
            cmd.Connection = cn
            sSql = " SELECT COUNT (B.DR_SLNO) DOWNLOADCOUNT "
            sSql = sSql & "  FROM ERXUPLOADMAST A, ERXUPLOADDETL B "
            sSql = sSql & " WHERE A.ERXUPID = B.ERXUPID AND ERXREFNO= '" & eRxRefNo.Trim & "'"
            cmd.CommandText = sSql
            iCount = cmd.ExecuteScalar
            cn.Close()
            Return IIf(iCount > 0, True, False)
        Catch ex As Exception
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed on IseRxDownloaded", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Unlinks the consult's prescription rows from the reference number and marks its uploads
    ''' CANCELLED='Y'. Both pharmacy download queries filter on CANCELLED='N', so a cancelled upload
    ''' can no longer be downloaded. Oracle stores the empty strings written here as null.
    ''' </summary>
    Public Function CancelUploadedeRx(ByVal eRxRefNo As String) As Boolean
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction

        Dim iCount As Integer = 0
        Dim sSql As String = ""
        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            sClinicalUser = c.GetClinicalUser
            cmd.Connection = cn
            trans = cn.BeginTransaction
            cmd.Transaction = trans

            '.Remove eRx Prescription Auth in Med.Order
            sSql = " UPDATE " & sClinicalUser & "OPMEDICINEPRESC  "
            sSql = sSql & "SET ERXUPID='', ERXREFNO='' "
            sSql = sSql & "WHERE ERXREFNO= '" & eRxRefNo.Trim & "'"
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()

            sSql = " UPDATE ERXUPLOADMAST  "
            sSql = sSql & "SET CANCELLED='Y' "
            sSql = sSql & "WHERE ERXREFNO= '" & eRxRefNo.Trim & "'"
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()

            trans.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed on CancelUploadedeRx", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

#End Region

#Region "Create eRx Authorized File"
    ''' <summary>
    ''' Returns one DataTable chosen by ReturnData (case-insensitive, trimmed): HEADER, BILLHEADER,
    ''' DIAGNOSIS or ACTION for the given DR_SLNO. Any other keyword leaves the command text empty,
    ''' so execution fails and the wrapped exception is thrown.
    ''' </summary>
    Function GetERxAuthorizationData(ByVal DrSlNo As String, ByVal ReturnData As String) As DataTable
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            DrSlNo = DrSlNo.Trim
            Select Case ReturnData.ToUpper.Trim
                Case "HEADER"
                    sSql = " SELECT  "
                    sSql = sSql & "DR_SLNO, DRD_DATE, IP_NO, PT_NO, DO_CODE, "
                    sSql = sSql & "   BMC_SLNO, OU_CODE, VSC_SLNO,  "
                    sSql = sSql & "   ERXREFNO, PAYERID, SENDERID, CLINICIAN,  "
                    sSql = sSql & "   MEMBERID, EMIRATESID, DOB,  "
                    sSql = sSql & "   WEIGHT, FACILITYID, ENCOUNTERTYPE, ERXREFNO,ERXAUTHID,PHARMACY_AUTHID "
                    sSql = sSql & "FROM PATDRGREQMST  "
                    ' Requests cancelled through DRC_CANCEL are excluded; a null flag counts as
                    ' not cancelled.
                    sSql = sSql & "WHERE NVL( DRC_CANCEL,'N')='N'  "
                    sSql = sSql & "AND DR_SLNO='" & DrSlNo & "' "
                ' BILLHEADER pairs the request with its uncancelled credit bill ('R') by reference
                ' number and trimmed member ID, and takes BMC_SLNO from the bill rather than from
                ' the request.
                Case "BILLHEADER"
                    sSql = " SELECT   "
                    sSql = sSql & "   A.DR_SLNO, A.DRD_DATE, A.IP_NO, A.PT_NO, A.DO_CODE,  "
                    sSql = sSql & "   B.BMC_SLNO, A.OU_CODE, A.VSC_SLNO,   "
                    sSql = sSql & "   A.ERXREFNO, A.PAYERID, A.SENDERID, A.CLINICIAN,   "
                    sSql = sSql & "   A.MEMBERID, A.EMIRATESID, A.DOB,   "
                    sSql = sSql & "   A.WEIGHT, A.FACILITYID, A.ENCOUNTERTYPE, A.ERXAUTHID,A.PHARMACY_AUTHID  "
                    sSql = sSql & "FROM PATDRGREQMST A , PBILLMAST B   "
                    sSql = sSql & "WHERE NVL( DRC_CANCEL,'N')='N'   "
                    sSql = sSql & "AND A.ERXREFNO = B.ERXREFNO "
                    ' The decode maps a null PT_NO to '1' on both sides, so two null patient
                    ' numbers still match. A null on one side matches only a patient number of
                    ' '1'.
                    sSql = sSql & "AND decode(nvl(A.PT_NO,'1'),'1','1',A.PT_NO) = decode(nvl(B.PT_NO,'1'),'1','1',B.PT_NO) "
                    sSql = sSql & "AND trim(A.MEMBERID) = trim(B.MEMBERID) "
                    sSql = sSql & "AND B.BMC_CANCEL = 'N' "
                    sSql = sSql & "AND B.BMC_CACR ='R' "
                    sSql = sSql & "AND DR_SLNO='" & DrSlNo & "'  "
                Case "DIAGNOSIS"
                    sSql = " SELECT  "
                    sSql = sSql & "DR_SLNO, DIA_TYPE, DIA_CODE "
                    sSql = sSql & "FROM ERXPREAUTHDIAGNOSIS "
                    sSql = sSql & "WHERE DR_SLNO='" & DrSlNo & "' "
                Case "ACTION"
                    sSql = " SELECT  "
                    sSql = sSql & "    DR_SLNO,  ACT_ID,  "
                    sSql = sSql & "    ACT_TYPE, ACT_CODE, ACT_QTY, ACT_NET, CLINICIAN, "
                    ' Missing rates and deducted quantities read as 0 through nvl.
                    sSql = sSql & "   IT_CODE, MR_CODE, CM_CODE,  DRN_QTY, nvl(ITN_RATE,0) ITN_RATE, DOSAGE, DURATION,  "
                    sSql = sSql & "   INSTRUCTION, DRN_ORDER, DRN_SALEQTY,  "
                    sSql = sSql & "   DRC_MARK, nvl(PTN_ERX_DEDUCTQTY,0) PTN_ERX_DEDUCTQTY, DRC_CANCELUSCODE, "
                    sSql = sSql & "   REMARKS, DAYS, VSN_QTY, PTN_DISPER, PTN_DISAMT     "
                    sSql = sSql & "FROM PATDRGREQDET "
                    sSql = sSql & "WHERE DR_SLNO='" & DrSlNo & "' "
            End Select
            cmd.CommandText = sSql
            Using rd As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(rd)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get GetERxAuthorizationData.", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Stores the authorization ID on the request, which Check_eRxAuthID later uses to find the
    ''' DR_SLNO from a reply's ID. It also sets ERC_PRIORREQUESTSENT on the newest upload linked to
    ''' the request. Both updates commit together; the method returns True or throws.
    ''' </summary>
    Function UpdateERxAuthID(ByVal UniqueAuthorizationID As String, ByVal DrSlNo As String) As Boolean
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction
        Dim sSql As String = ""
        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            sClinicalUser = c.GetClinicalUser
            cmd.Connection = cn
            trans = cn.BeginTransaction
            cmd.Transaction = trans
            sSql = "UPDATE PATDRGREQMST SET ERXAUTHID= '" & UniqueAuthorizationID & "'  WHERE DR_SLNO='" & DrSlNo & "'"
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()
            ' MAX(ERXUPID) over the detail rows stamped with this DR_SLNO picks a single upload
            ' even when several are linked; the dispensing and prior-auth updates use the same
            ' rule.
            sSql = " update erxuploadmast set ERC_PRIORREQUESTSENT='Y' WHERE ERXUPID in (Select max(ERXUPID) ERXUPID from erxuploaddetl where DR_SLNO='" & DrSlNo & "')"
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()
            trans.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed on UpdateERxAuthID", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks the request's newest upload as dispensed. When the bill carries an insurance serial,
    ''' it also opens a claim submission: header and detail rows, a claim status row for the bill,
    ''' the SUB parameter row and the bill's claim flag. All writes share one transaction; the
    ''' method returns True or throws.
    ''' </summary>
    Function UpdateERxClaimSubmission(ByVal DrSlNo As String, ByVal Billserial As String, nSubmissionAmount As Double) As Boolean
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction
        Dim sSql As String = ""
        Dim _InsuranceClaimMainSerial As String = ""
        Dim _InsuranceClaimStatusSerial As Integer
        Dim dtData As DataTable
        Dim _insuranceDto As New InsuranceDto
        Dim _insuranceDAL As New InsuranceDAL
        Dim cls As New ClassDbFunctions
        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            sClinicalUser = c.GetClinicalUser
            cmd.Connection = cn
            trans = cn.BeginTransaction
            cmd.Transaction = trans
            sSql = " update erxuploadmast set ERC_DISPENSED='Y' WHERE ERXUPID in (Select max(ERXUPID) ERXUPID from erxuploaddetl where DR_SLNO='" & DrSlNo & "') "
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()

            ' insert ins eclaim sub
            dtData = GetBillMasterData(Billserial)
            ' GetBillMasterData runs on its own connection and returns only credit bills ('R').
            ' Rows(0) requires the bill to exist; otherwise the exception also rolls back the
            ' dispensed flag.
            If Not IsDBNull(dtData.Rows(0)("INS_SLNO")) Then
                _insuranceDto = _insuranceDAL.GetInsurancesByInsSlNo(dtData.Rows(0)("INS_SLNO"))

                Dim dt As New DataTable
                sSql = " Select GEN_INSSUBMISSTIONNO('" & HttpContext.Current.Session("HoCode") & "') SubNo from dual "
                cmd.CommandText = sSql
                Using rd As OleDb.OleDbDataReader = cmd.ExecuteReader
                    dt.Load(rd)
                End Using
                ' The submission number comes from GEN_INSSUBMISSTIONNO for the site; no row or a
                ' null result falls back to "1".
                If dt.Rows.Count > 0 Then
                    If IsDBNull(dt.Rows(0)("SubNo")) Then
                        _InsuranceClaimMainSerial = "1"
                    Else
                        _InsuranceClaimMainSerial = dt.Rows(0)("SubNo")
                    End If
                Else
                    _InsuranceClaimMainSerial = "1"
                End If

                sSql = " INSERT INTO INS_ECLAIMSUB (INN_SUBNO, IND_SUBFROM, IND_SUBTO, INC_TPCODE, INC_INCODE, INC_PHARMONLY, INC_MARK,MH_CODE) "
                ' The submission period is the single bill date, used as both the from and the to
                ' date.
                sSql = sSql & "VALUES('" & _InsuranceClaimMainSerial & "', to_date('" & cls.GetDateString(dtData.Rows(0)("BMD_DATE"), "dd/MM/yyyy") & "','dd/MM/yyyy'), to_date('" & cls.GetDateString(dtData.Rows(0)("BMD_DATE"), "dd/MM/yyyy") & "','dd/MM/yyyy'),"
                ' With a TPA code, the header carries the TPA and the detail carries the insurance
                ' code. Without one, the header carries the insurance code and the detail's
                ' IN_CODE is empty. Len of Nothing is 0, so a missing TPA code takes the second
                ' path.
                If Len(_insuranceDto.TPACode) > 0 Then
                    sSql = sSql & "'" & _insuranceDto.TPACode & "','',"
                Else
                    sSql = sSql & "'','" & _insuranceDto.InsuranceCode & "',"
                End If
                sSql = sSql & " 'Y', 'N','" & HttpContext.Current.Session("HoCode") & "') "
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()
                sSql = " insert into INS_ECLAIMSUBDETL (INN_SUBNO, IN_CODE, PO_CODE) values ('" & _InsuranceClaimMainSerial & "',"
                If Len(_insuranceDto.TPACode) > 0 Then
                    sSql = sSql & "'" & _insuranceDto.InsuranceCode & "',"
                Else
                    sSql = sSql & "'',"
                End If
                sSql = sSql & "'" & _insuranceDto.PolicyCode & "') "
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

                'insert ins_claimstatus
                sSql = " insert into INS_CLAIMSTATUS (INS_MAINSLNO, INN_NUMBER, INS_MODULE, INS_STATUS, INS_DATE, US_CODE, EDITDATE, INS_SLNO, MH_CODE, "
                ' The status row is keyed by the bill serial with sequence 1, status 'S', module
                ' 'PH' and type 'W', and it stores nSubmissionAmount as the submitted amount.
                sSql = sSql & " INS_SUBNO, INS_SEQNO, INS_REMARKS, IND_SUBMITTEDAMT, INC_TYPE) "
                sSql = sSql & " values ('" & Billserial & "',1, 'PH', 'S', sysdate, '', sysdate, '" & dtData.Rows(0)("INS_SLNO") & "', '" & dtData.Rows(0)("MH_CODE") & "', "
                sSql = sSql & " '" & _InsuranceClaimMainSerial & "', 1, '', " & nSubmissionAmount & ",'W') "
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

                'update Ins_param
                sSql = " update ins_param set INS_SUBNO='" & _InsuranceClaimMainSerial & "' where INS_KEY='SUB' AND inc_mhcode='" & HttpContext.Current.Session("HoCode") & "' "
                ' Records the number just used as the site's current SUB value in ins_param.
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

                'update pbillmast
                If Billserial.Trim.Length > 0 Then
                    ' The bill's claim flag is set only when a bill serial was supplied.
                    sSql = " UPDATE PBILLMAST SET BMC_CLAIM='S', BMD_LASTSUBDT=SYSDATE WHERE  BMC_SLNO='" & Billserial.Trim & "' "
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()
                End If
            End If

            trans.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed on UpdateERxClaimSubmission", ex)
        Finally
            ' dtData is Nothing when GetBillMasterData failed, hence the check.
            If dtData IsNot Nothing Then dtData.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

#End Region

#Region "Read eRx Authorized File"
    ''' <summary>
    ''' Validates sXml against the XSD at xmlSchemaPath and returns an HTML fragment of numbered
    ''' messages, or an empty string when nothing was reported. Every validation event counts,
    ''' warnings included, so two events give "&lt;b&gt;1&lt;/b&gt;.
    ''' msg&lt;br/&gt;&lt;b&gt;2&lt;/b&gt;. msg&lt;br/&gt;". Load or parse exceptions append their
    ''' bare message.
    ''' </summary>
    Function ValidateXml(ByVal sXml As String, ByVal xmlSchemaPath As String) As String
        Dim m_nbErrors As Integer = 0
        Dim sError As String = ""
        Try
            Dim sc As XmlSchemaSet = New XmlSchemaSet
            sc.Add(String.Empty, xmlSchemaPath)
            Dim doc As XmlDocument = New XmlDocument
            doc.Schemas = sc
            doc.LoadXml(sXml)
            doc.Validate(Sub(send As Object, ve As ValidationEventArgs)
                             m_nbErrors = m_nbErrors + 1
                             sError = sError & "<b>" & m_nbErrors & "</b>. " & ve.Message & "<br/>"
                         End Sub)

        Catch xmlExc As XmlSchemaValidationException
            sError = sError & xmlExc.Message
        Catch xmlEx As XmlException
            sError = sError & xmlEx.Message
        Catch ex As Exception
            sError = sError & ex.Message
        End Try
        Return sError
    End Function

    ''' <summary>
    ''' Applies a prior-authorization reply to drug requests. Each Authorization's ID is resolved to
    ''' a DR_SLNO through Check_eRxAuthID, and that request receives the result letter, denial code,
    ''' comments, the payer's ID and the file ID. sFoundAuthId returns the IDPayer of the last
    ''' Authorization read, or empty if it had none. Returns True when the last Authorization
    ''' matched a request.
    ''' </summary>
    Function Save_eRx_PriorAuthApproval(ByVal sXML As String, ByVal eRxFileID As String, ByRef sFoundAuthId As String) As Boolean
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction
        Dim xDoc As XmlDocument

        Dim sDRSLNO As String = ""
        Dim sSql As String = ""

        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            sClinicalUser = c.GetClinicalUser
            cmd.Connection = cn
            trans = cn.BeginTransaction
            cmd.Transaction = trans

            xDoc = New XmlDocument
            sDRSLNO = ""
            sSql = ""
            Dim sMH_CODE As String = ""

            xDoc.LoadXml(sXML)

            ' sMH_CODE holds the DR_SLNO found for the current Authorization and keeps the last
            ' one's value after the loop; an Authorization with no match is skipped.
            For Each objAuth As XmlNode In xDoc.SelectNodes("Prior.Authorization/Authorization")

                sDRSLNO = objAuth.SelectSingleNode("ID").InnerText

                Try
                    sFoundAuthId = objAuth.SelectSingleNode("IDPayer").InnerText
                Catch ex As Exception
                    sFoundAuthId = ""
                End Try

                ' Check_eRxAuthID queries on its own connection, outside this transaction.
                sMH_CODE = Check_eRxAuthID(sDRSLNO)

                If sMH_CODE.Length > 0 Then

                    Dim strDenialCode As String = ""
                    Dim strComments As String = ""
                    Try
                        strDenialCode = objAuth.SelectSingleNode("DenialCode").InnerText
                    Catch ex As Exception
                        strDenialCode = ""
                    End Try
                    Try
                        ' Comments are cut to their first 2000 characters with Left; a missing
                        ' element gives an empty string.
                        strComments = Left(objAuth.SelectSingleNode("Comments").InnerText, 2000)
                    Catch ex As Exception
                        strComments = ""
                    End Try

                    sSql = "UPDATE PATDRGREQMST SET AUTH_RESULT= ?, "
                    sSql += " DENIALCODE = ?, "
                    sSql += " PREAUTHCOMMENTS = ?, "
                    'STORE ERX AUTH CODE
                    sSql += " PHARMACY_AUTHID = ?, "

                    sSql += " ERXFILEID = ? "
                    sSql += " WHERE DR_SLNO='" & sMH_CODE & "'"
                    cmd.CommandText = sSql
                    cmd.Parameters.Clear()
                    ' Only the first letter of Result is stored, uppercased, so "Yes" gives Y and
                    ' "No" gives N. An empty Result makes Substring throw and rolls back the whole
                    ' reply.
                    cmd.Parameters.AddWithValue("AUTH_RESULT", objAuth.SelectSingleNode("Result").InnerText.Substring(0, 1).ToUpper)
                    cmd.Parameters.AddWithValue("DENIALCODE", strDenialCode)
                    cmd.Parameters.AddWithValue("PREAUTHCOMMENTS", strComments)
                    cmd.Parameters.AddWithValue("PHARMACY_AUTHID", sFoundAuthId)
                    cmd.Parameters.AddWithValue("ERXFILEID", eRxFileID.Trim)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                    sSql = " update erxuploadmast set ERC_PRIORAUTHDOWNLOADED='Y' WHERE ERXUPID in (Select max(ERXUPID) ERXUPID from erxuploaddetl where DR_SLNO='" & sMH_CODE & "')"
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()

                End If


            Next

            ' Activity updates run only when the last Authorization matched. In that case every
            ' Activity under any Authorization is applied to that single DR_SLNO, matched by
            ' ACT_ID and ACT_CODE.
            If sMH_CODE.Length > 0 Then

                Dim sActId As String = ""
                Dim sActcode As String = ""
                Dim strDenialCode As String = ""
                Dim nPatientShare As Double = 0

                For Each objActivity As XmlNode In xDoc.SelectNodes("Prior.Authorization/Authorization/Activity")

                    sActId = objActivity.SelectSingleNode("ID").InnerText
                    sActcode = objActivity.SelectSingleNode("Code").InnerText
                    strDenialCode = ""
                    nPatientShare = 0


                    Try
                        strDenialCode = objActivity.SelectSingleNode("DenialCode").InnerText
                    Catch ex As Exception
                        strDenialCode = ""
                    End Try
                    Try
                        ' Val reads the leading number, so "12.50" gives 12.5 and "" gives 0; a
                        ' missing PatientShare element also gives 0 through the Catch.
                        nPatientShare = Val(objActivity.SelectSingleNode("PatientShare").InnerText)
                    Catch ex As Exception
                        nPatientShare = 0
                    End Try

                    sSql = "UPDATE PATDRGREQDET SET ACT_QTY= ?, "
                    ' Net and PaymentAmount have no fallback, so a missing element throws and
                    ' rolls back the reply.
                    sSql += " ACT_NET = " & Val(objActivity.SelectSingleNode("Net").InnerText) & ", "
                    sSql += " PATIENTSHARE = " & nPatientShare & ", "
                    sSql += " PAYMENTAMOUNT = " & Val(objActivity.SelectSingleNode("PaymentAmount").InnerText) & ", "
                    sSql += " DENIALCODE = ? "

                    sSql += " WHERE DR_SLNO='" & sMH_CODE & "' AND ACT_ID= ? AND ACT_CODE= ? "
                    cmd.CommandText = sSql
                    cmd.Parameters.Clear()
                    ' ACT_QTY is bound as the raw Quantity text.
                    cmd.Parameters.AddWithValue("ACT_QTY", objActivity.SelectSingleNode("Quantity").InnerText)
                    cmd.Parameters.AddWithValue("DENIALCODE", strDenialCode)
                    cmd.Parameters.AddWithValue("ACT_ID", sActId)
                    cmd.Parameters.AddWithValue("ACT_CODE", sActcode)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                Next
            End If

            trans.Commit()
            cn.Close()
            If sMH_CODE.Length > 0 Then Return True Else Return False
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed on Save_eRx_PriorAuthApproval", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Applies an authorization reply to staged uploads rather than to drug requests. Each
    ''' Authorization's ID is matched against ERXID through IsFileUploaded, and a matched upload
    ''' receives ERC_ERXAUTHDOWNLOADED='Y', the result, denial code, comments and payer ID. Returns
    ''' True when the last Authorization matched an upload.
    ''' </summary>
    Function Save_eRx_Authorization(ByVal sXML As String, ByVal eRxFileID As String) As Boolean
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction
        Dim xDoc As XmlDocument
        Dim nUploadId As Int32

        Dim sDRSLNO As String = ""
        Dim sSql As String = ""

        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            sClinicalUser = c.GetClinicalUser
            cmd.Connection = cn
            trans = cn.BeginTransaction
            cmd.Transaction = trans

            xDoc = New XmlDocument
            sDRSLNO = ""
            sSql = ""
            Dim sMH_CODE As String = ""

            xDoc.LoadXml(sXML)

            For Each objAuth As XmlNode In xDoc.SelectNodes("Prior.Authorization/Authorization")

                ' IsFileUploaded gives 0 for an unknown ID; nUploadId keeps the last
                ' Authorization's value after the loop.
                nUploadId = IsFileUploaded(objAuth.SelectSingleNode("ID").InnerText)

                If nUploadId > 0 Then


                    Dim strResult As String
                    ' A Result of "Yes" in any case becomes Y; every other value, including
                    ' "Partial", becomes N.
                    If objAuth.SelectSingleNode("Result").InnerText.ToUpper = "YES" Then
                        strResult = "Y"
                    Else
                        strResult = "N"
                    End If

                    ' sDRSLNO holds the payer's IDPayer here, which is stored in ERX_AUTH_IDPAYER.
                    sDRSLNO = objAuth.SelectSingleNode("IDPayer").InnerText

                    Dim strDenialCode As String = ""
                    Dim strComments As String = ""
                    Try
                        strDenialCode = Left(objAuth.SelectSingleNode("DenialCode").InnerText, 2000)
                    Catch ex As Exception
                        strDenialCode = ""
                    End Try
                    Try
                        strComments = Left(objAuth.SelectSingleNode("Comments").InnerText, 2000)
                    Catch ex As Exception
                        strComments = ""
                    End Try
                    sSql = "UPDATE ERXUPLOADMAST SET ERC_ERXAUTHDOWNLOADED= 'Y', "
                    sSql = sSql & " ERX_AUTH_DENIALCODE = ?, "
                    sSql = sSql & " ERX_AUTH_COMMENTS = ?, "
                    sSql = sSql & " ERX_AUTH_IDPAYER = ?, "
                    sSql = sSql & " ERX_AUTH_RESULT = '" & strResult.ToUpper & "' "
                    sSql = sSql & " WHERE ERXUPID= " & nUploadId
                    cmd.CommandText = sSql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("ERX_AUTH_DENIALCODE", strDenialCode)
                    cmd.Parameters.AddWithValue("ERX_AUTH_COMMENTS", strComments)
                    cmd.Parameters.AddWithValue("ERX_AUTH_IDPAYER", sDRSLNO)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()


                End If
            Next

            ' As in Save_eRx_PriorAuthApproval, every Activity in the reply updates the last
            ' matched upload's detail rows by ACT_ID and ACT_CODE; only the denial code is stored.
            If nUploadId > 0 Then

                Dim sActId As String = ""
                Dim sActcode As String = ""
                Dim strDenialCode As String = ""
                Dim nPatientShare As Double = 0

                For Each objActivity As XmlNode In xDoc.SelectNodes("Prior.Authorization/Authorization/Activity")

                    sActId = objActivity.SelectSingleNode("ID").InnerText
                    sActcode = objActivity.SelectSingleNode("Code").InnerText
                    strDenialCode = ""
                    nPatientShare = 0


                    Try
                        strDenialCode = objActivity.SelectSingleNode("DenialCode").InnerText
                    Catch ex As Exception
                        strDenialCode = ""
                    End Try
                    sSql = "UPDATE ERXUPLOADDETL SET ERX_AUTH_DENIALCODE = ? "
                    sSql += " WHERE ERXUPID= " & nUploadId & " AND ACT_ID= ? AND ACT_CODE= ? "
                    cmd.CommandText = sSql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("ERX_AUTH_DENIALCODE", strDenialCode)
                    cmd.Parameters.AddWithValue("ACT_ID", sActId)
                    cmd.Parameters.AddWithValue("ACT_CODE", sActcode)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                Next

            End If

            trans.Commit()
            cn.Close()
            If nUploadId > 0 Then Return True Else Return False
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed on Save_eRx_Authorization", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the trimmed DR_SLNO of the request whose ERXAUTHID equals UnID, or "" when none
    ''' matches: ExecuteScalar gives Nothing, and Len(Nothing) is 0.
    ''' </summary>
    Private Function Check_eRxAuthID(ByVal UnID As String) As String
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim sSql, sMH_CODE As String
        sSql = ""
        sMH_CODE = ""
        Try

            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            sClinicalUser = c.GetClinicalUser
            cmd.Connection = cn
            sSql = "SELECT DR_SLNO FROM PATDRGREQMST WHERE ERXAUTHID= ? "
            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("ERXAUTHID", UnID)
            sMH_CODE = cmd.ExecuteScalar()
            cn.Close()
            If Len(sMH_CODE) > 0 Then
                Return sMH_CODE.Trim
            Else
                Return ""
            End If
        Catch ex As Exception
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed on Check_eRxAuthID", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Ignores both arguments and returns Nothing.
    ''' </summary>
    Private Function ValidateEvents(ByVal send As Object, ByVal ve As System.Xml.Schema.ValidationEventArgs) As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Parses with NumberStyles.Float and the invariant culture: " 7 " gives 7, "-1.5" gives -1.5
    ''' and "1.5e2" gives 150, while "1,000" or "" throw FormatException. The Decimal result makes
    ''' AddWithValue bind a decimal parameter.
    ''' </summary>
    Private Function ParseNumber(ByVal sValue As String) As Decimal
        Return Decimal.Parse(sValue, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns the credit bill ('R') with the given serial, or an empty table. GROSS is co-payment
    ''' plus credit; for example, 20 co-payment and 80 credit give GROSS 100, PATIENTSHARE 20 and
    ''' NET 80.
    ''' </summary>
    Public Function GetBillMasterData(ByVal sBMCSlNo As String) As DataTable
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim _cmd As New OleDb.OleDbCommand

        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            sClinicalUser = c.GetClinicalUser
            _cmd.Connection = cn

            sSql = " SELECT (RPN_TOTCOPAYMENT + BMN_CREDIT)  GROSS, "
            sSql = sSql & "        RPN_TOTCOPAYMENT   PATIENTSHARE, "
            sSql = sSql & "        BMN_CREDIT NET,BMC_CACR BillMode,to_char(BMD_DATE,'YYYY') Year,BM_NO BillNo,PT_NO,BMD_DATE,MH_CODE,INS_SLNO, MEMBERID, ERXREFNO "
            sSql = sSql & "        FROM  PBILLMAST "
            sSql = sSql & "        WHERE BMC_CACR='R' AND BMC_SLNO='" & sBMCSlNo.Trim & "' "
            _cmd.CommandText = sSql
            Using rd As OleDb.OleDbDataReader = _cmd.ExecuteReader
                dt.Load(rd)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed on GetBillMasterData", ex)
        Finally
            _cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per billed item and activity for the bill. Sold quantities and amounts come
    ''' from the first query and returned ones from the second, negated, and the two are grouped and
    ''' summed. Items whose net sums to 0, such as fully returned ones, are dropped by HAVING.
    ''' </summary>
    Public Function GetBillDetailsData(ByVal sBMCSlNo As String) As DataTable
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim _cmd As New OleDb.OleDbCommand

        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            sClinicalUser = c.GetClinicalUser
            _cmd.Connection = cn
            sSql = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc Itc_Drgcode,Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,Servdesc,Sum(Ptpay) Ptpay,claimformno,Ins_ApprovalCode, activityid From ( "
            sSql = sSql & "Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty, "
            sSql = sSql & "Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, "
            ' For a credit bill, Net is the full line amount when the bill has no scheme code or
            ' the line's scheme flag is 'N'; otherwise it is the amount minus co-payment, so 100
            ' with co-payment 20 gives Net 80 and Ptpay 20. Ptpay is 0 without a scheme code and
            ' the full amount when the flag is 'N'. Non-credit bills get Net 0 and a null Ptpay.
            sSql = sSql & "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), "
            sSql = sSql & "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',Nvl(Pbilldetl.Bdn_Amount,0), "
            sSql = sSql & "(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0) Net, "
            sSql = sSql & "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, "
            sSql = sSql & "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, "
            sSql = sSql & "Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype, "
            sSql = sSql & "Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, "
            ' The approval code is the line's own code when present, else the bill-level code.
            sSql = sSql & "(pbillmast.Bmc_Insclame)claimformno,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE)Ins_ApprovalCode,pbilldetl.bdc_activityid activityid "
            sSql = sSql & "From Pbillmast,Pbilldetl,Meddesc,Doctor "
            sSql = sSql & "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno "
            sSql = sSql & "And Pbillmast.Do_Code = Doctor.Do_Code "
            sSql = sSql & "And Pbilldetl.It_Code = Meddesc.It_Code "
            sSql = sSql & "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' "
            sSql = sSql & "And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' "
            sSql = sSql & "And Pbillmast.Bmc_Slno = '" & sBMCSlNo.Trim & "' "
            sSql = sSql & "Union All "
            ' Return lines come from Mretdetl, matched to the bill line by item and document keys,
            ' with quantity, net and Ptpay negated. Net is the return amount less discount, and
            ' under a scheme also less return co-payment. For example, 100 with discount 0 and
            ' co-payment 20 gives -80, which cancels a sold line of Net 80 to a sum of 0.
            sSql = sSql & "Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Mrn_Qty,0) * -1 Qty, "
            sSql = sSql & "Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, "
            sSql = sSql & "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- "
            sSql = sSql & "Nvl(Mretdetl.Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- "
            sSql = sSql & "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, "
            sSql = sSql & "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', "
            sSql = sSql & "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, "
            sSql = sSql & "Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype, "
            sSql = sSql & "Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, "
            sSql = sSql & "(pbillmast.Bmc_Insclame)claimformno,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE)Ins_ApprovalCode,pbilldetl.bdc_activityid activityid "
            sSql = sSql & "From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor "
            sSql = sSql & "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno "
            sSql = sSql & "And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno "
            sSql = sSql & "And Pbilldetl.It_Code = Mretdetl.It_Code "
            sSql = sSql & "And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno "
            sSql = sSql & "And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype "
            sSql = sSql & "And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno "
            sSql = sSql & "And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno "
            sSql = sSql & "And Pbillmast.Do_Code = Doctor.Do_Code "
            sSql = sSql & "And Mretdetl.It_Code = Meddesc.It_Code "
            sSql = sSql & "And Nvl(Mretmast.Mrc_Cancel,'N') = 'N' "
            sSql = sSql & "And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' "
            sSql = sSql & "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' "
            sSql = sSql & "And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' "
            sSql = sSql & "And Pbilldetl.Bmc_Slno = '" & sBMCSlNo.Trim & "' "
            ' Grouping by invoice date uses the bill line's date on both sides, so a sale and its
            ' return fall into the same group.
            sSql = sSql & ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,claimformno,Ins_ApprovalCode ,activityid "
            sSql = sSql & "Having Sum(Net) <> 0"
            _cmd.CommandText = sSql

            Using rd As OleDb.OleDbDataReader = _cmd.ExecuteReader
                dt.Load(rd)
            End Using

            cn.Close()
            Return dt
        Catch ex As Exception
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed on GetBillDetailsData", ex)
        Finally
            _cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
#End Region

#Region "Extra"
    ''' <summary>
    ''' Returns the ERXUPID whose ERXID equals the trimmed eRxID. When none exists it returns 0,
    ''' since ExecuteScalar gives Nothing and Nothing converts to 0; with several matches, the first
    ''' returned row wins.
    ''' </summary>
    Public Function IsFileUploaded(ByVal eRxID As String) As Integer
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim _cmd As New OleDb.OleDbCommand
        Dim nUploadNumber As Integer
        Dim sSql As String = ""
        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            _cmd.Connection = cn
            sSql = "SELECT NVL(ERXUPID,0) as ERXUPID FROM ERXUPLOADMAST WHERE ERXID= ? "
            _cmd.CommandText = sSql
            _cmd.Parameters.AddWithValue("ERXID", eRxID.Trim)
            nUploadNumber = _cmd.ExecuteScalar()
            Return nUploadNumber
        Catch ex As Exception
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed on IsFileUploaded", ex)
        Finally
            _cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the ERXID of the upload whose detail rows carry this DR_SLNO, or Nothing when none
    ''' does; with several distinct ERXIDs, the first returned one is used.
    ''' </summary>
    Function GeteRxUniqueAuthorizationID(ByVal DrSlNo As String) As String
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim _cmd As New OleDb.OleDbCommand
        Dim sAuthID As String
        Dim sSql As String = ""
        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            _cmd.Connection = cn
            sSql = "SELECT DISTINCT A.ERXID AS ERXID FROM ERXUPLOADMAST A, ERXUPLOADDETL B"
            sSql = sSql & " WHERE A.ERXUPID=B.ERXUPID AND  B.DR_SLNO= '" & DrSlNo.Trim & "' "
            _cmd.CommandText = sSql
            sAuthID = _cmd.ExecuteScalar()
            Return sAuthID
        Catch ex As Exception
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed on GeteRxUniqueAuthorizationID", ex)
        Finally
            _cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reopens a request for authorization. "BILLED" or "DISPENSED" (case-insensitive) also undo
    ''' dispensing and billing: the bill link and issue date are cleared, sale quantities zeroed,
    ''' lines unmarked, PATDRGBILLDET rows deleted and all four upload flags reset. Any other mode,
    ''' including the default, resets only the prior request and prior authorization flags.
    ''' </summary>
    Function CancelERxAuthID(ByVal DrSlNo As String, Optional ByVal CancelMode As String = "") As Boolean
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim _cmd As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction
        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            _cmd.Connection = cn
            trans = cn.BeginTransaction
            _cmd.Transaction = trans

            Dim sSql As String = ""

            If CancelMode.Trim.ToUpper = "BILLED" Or CancelMode.Trim.ToUpper = "DISPENSED" Then
                '.clear dispensing
                '.clear billed 
                sSql = " Update patdrgreqmst set bmc_slno=null, DRD_ISSUEDATE=null where dr_slno= '" & DrSlNo & "' "
                _cmd.CommandText = sSql
                _cmd.ExecuteNonQuery()

                sSql = " UPDATE ERXUPLOADMAST   "
                sSql = sSql & " SET  ERC_PRIORREQUESTSENT='N', ERC_PRIORAUTHDOWNLOADED='N',ERC_DISPENSED='N',ERC_BILLED='N' "
                ' Unlike the MAX(ERXUPID) rule used when these flags are set, the reset touches
                ' every upload linked to the DR_SLNO.
                sSql = sSql & " WHERE ERXUPID IN(SELECT DISTINCT ERXUPID FROM ERXUPLOADDETL WHERE DR_SLNO='" & DrSlNo & "') "
                _cmd.CommandText = sSql
                _cmd.ExecuteNonQuery()

                sSql = " Update patdrgreqdet set DRN_SALEQTY=0,DRC_MARK='N' where dr_slno='" & DrSlNo & "' "
                _cmd.CommandText = sSql
                _cmd.ExecuteNonQuery()

                sSql = " Delete from PATDRGBILLDET where dr_slno='" & DrSlNo & "' "
                _cmd.CommandText = sSql
                _cmd.ExecuteNonQuery()
            Else
                sSql = " UPDATE ERXUPLOADMAST   "
                sSql = sSql & " SET  ERC_PRIORREQUESTSENT='N', ERC_PRIORAUTHDOWNLOADED='N' "
                sSql = sSql & " WHERE ERXUPID IN(SELECT DISTINCT ERXUPID FROM ERXUPLOADDETL WHERE DR_SLNO='" & DrSlNo & "') "
                _cmd.CommandText = sSql
                _cmd.ExecuteNonQuery()
            End If

            trans.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed on Cancellation of ERx Authurization", ex)
        Finally
            _cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the staged upload for a reference number: HEADER gives ERXUPLOADMAST rows and ACTION
    ''' gives ERXUPLOADDETL rows. Each is outer-joined to ECLAIMDENIALCODE, so rows without a known
    ''' denial code still appear with a null description. Any other keyword leaves the command text
    ''' empty and fails with the wrapped exception.
    ''' </summary>
    Public Function GetERxUploadedData(ByVal eRxRefNo As String, ByVal ReturnData As String) As DataTable
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            eRxRefNo = eRxRefNo.Trim
            Select Case ReturnData.ToUpper.Trim
                Case "HEADER"

                    sSql = " SELECT  "
                    sSql = sSql & "ERXUPID, SENDERID, RECEIVERID,  "
                    sSql = sSql & "   TRANSDATE, ERXID, ERXTYPE,  "
                    sSql = sSql & "   PAYERID, CLINICIAN, MEMBERID,  "
                    sSql = sSql & "   EMIRATESID, DOB, WEIGHT,  "
                    sSql = sSql & "   EMAILID, FACILITYID, ENCOUNTERTYPE,  "
                    sSql = sSql & "   ERXREFNO, PREAUTHTRANSDATE, PREAUTHRESULT,  "
                    sSql = sSql & "   PREAUTHID, PREAUTHIDPAYER, PREAUTHDENIALCODE,  "
                    sSql = sSql & "   PREAUTHSTART, PREAUTHEND, PREAUTHCOMMENTS,  "
                    sSql = sSql & "   PT_NO, DO_CODE, OPN_KEY,  "
                    sSql = sSql & "   VSC_SLNO, CANCELLED, INS_SLNO,  "
                    sSql = sSql & "   ERC_PHDOWNLOADED, ERC_PRIORREQUESTSENT, ERC_PRIORAUTHDOWNLOADED,  "
                    sSql = sSql & "   ERC_DISPENSED, ERC_PHCODE, ERC_BILLED,  "
                    sSql = sSql & "   ERXUP_FILENAME, ERC_ERXAUTHDOWNLOADED, ERX_AUTH_RESULT,  "
                    sSql = sSql & "   ERX_AUTH_IDPAYER, ERX_AUTH_COMMENTS, ERX_AUTH_DENIALCODE, ECLAIMDENIALCODE.DENIAL_DESCR AS DENIAL_DESCR "
                    sSql = sSql & "FROM ERXUPLOADMAST, ECLAIMDENIALCODE "
                    sSql = sSql & "WHERE  ERXUPLOADMAST.ERX_AUTH_DENIALCODE=ECLAIMDENIALCODE.DENIAL_CODE(+) "
                    sSql = sSql & "AND ERXREFNO=? "
                    cmd.Parameters.AddWithValue("ERXREFNO", eRxRefNo)
                Case "ACTION"

                    sSql = " SELECT  "
                    sSql = sSql & "ERXUPID, ACT_ID, ACT_TYPE,  "
                    sSql = sSql & "   ACT_CODE, ACT_QTY, ACT_DURATION,  "
                    sSql = sSql & "   ACT_REFILLS, ACT_ROUTOFADMIN, ACT_INSTRUCTIONS,  "
                    sSql = sSql & "   FREQ_UNITPERFREQUENCY, FREQ_FREQUENCYVALUE, FREQ_FREQUENCYTYPE,  "
                    sSql = sSql & "   PREAUTHACT_ID, PREAUTHACT_NET, PREAUTHACT_PAYSHARE,  "
                    sSql = sSql & "   PREAUTHACT_PAYAMT, PREAUTHACT_DENIALCODE, IT_CODE,  "
                    sSql = sSql & "   ITC_DESC, CM_CODE, CMC_DESC,  "
                    sSql = sSql & "   DR_SLNO, ERX_AUTH_DENIALCODE, ECLAIMDENIALCODE.DENIAL_DESCR AS DENIAL_DESCR "
                    sSql = sSql & "FROM ERXUPLOADDETL, ECLAIMDENIALCODE "
                    sSql = sSql & "WHERE ERXUPLOADDETL.ERX_AUTH_DENIALCODE =ECLAIMDENIALCODE.DENIAL_CODE(+) "
                    ' The subquery must yield a single ERXUPID, because the equality comparison
                    ' accepts only one row; a reference number shared by two uploads makes it
                    ' fail.
                    sSql = sSql & "AND  ERXUPID = (SELECT DISTINCT ERXUPID FROM ERXUPLOADMAST WHERE  ERXREFNO= ?) "
                    cmd.Parameters.AddWithValue("ERXREFNO", eRxRefNo)
            End Select
            cmd.CommandText = sSql
            Using rd As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(rd)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get GetERxUploadedData.", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds an open (DLC_Status 'N') DHPO_LOG entry for the consult with the given message;
    ''' GetERxLog lists it until UpdateERxLog closes it. The serial is MAX+1, so an empty table
    ''' starts at 1.
    ''' </summary>
    Function SaveERxLog(ByVal _opConsultDto As OpConsultDto, ByVal msg As String) As Boolean
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction
        Dim sSql As String = ""
        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            trans = cn.BeginTransaction
            cmd.Transaction = trans
            Dim lngDlnSlno As Long
            sSql = "SELECT nvl(MAX(DLN_SLNO),0)+1  MaxSlNo  FROM DHPO_LOG "
            cmd.CommandText = sSql
            lngDlnSlno = cmd.ExecuteScalar
            sSql = "Insert into DHPO_LOG (DLN_SLNO, DLC_PTNO, DLC_VSCSLNO, DLC_IPNO, DLC_DOCODE, DLD_VSDDATE, DLD_EDTDATE, DLC_USCODE, DLC_MSG,DLC_Status,DLC_mhcode) Values("
            sSql = sSql & "" & lngDlnSlno & ", '"
            sSql = sSql & "" & _opConsultDto.PatientNo & "', '" & _opConsultDto.VisitSlNo & "', '', '" & _opConsultDto.DoctorCode & "', "
            ' The 'dd/MM/yyy' pattern prints a four-digit year in full, so the text still fits the
            ' 'dd/MM/yyyy' mask; quotes in msg are doubled.
            sSql = sSql & "TO_DATE('" & _opConsultDto.VisitDate.ToString("dd/MM/yyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), sysdate, '" & _opConsultDto.UserCode & "', '" & msg.Replace("'", "''") & "','N','" & HttpContext.Current.Session("HoCode") & "')"
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()
            trans.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed on SaveERxLog", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists open DHPO_LOG entries for the current site, newest first, with patient name, sex and
    ''' age text; each non-empty argument adds a filter. Inner joins to PATIENT, DOCTOR and
    ''' salutation drop entries that lack those rows.
    ''' </summary>
    Public Function GetERxLog(Optional ByVal PtNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal VscSlno As String = "", Optional ByVal FromDate As DateTime = Nothing, _
                                 Optional ByVal ToDate As DateTime = Nothing, Optional ByVal PtName As String = "") As DataTable
        Dim c As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sSql = "Select DLN_SLNO, DLC_PTNO, DLC_VSCSLNO, DLC_IPNO, DLC_DOCODE, DLD_VSDDATE, DLD_EDTDATE, DLC_USCODE, DLC_MSG,DoC_Name, initcap(replace(salutation.sac_alias,'.','') || '. ' || PATIENT.PTC_PtName) Ptc_PtName, "
            sSql = sSql & "  decode(Patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')SEX,"
            ' Age shows years when non-zero, else months, else days; for example, 0 years, 0
            ' months and 12 days give "12 Days".
            sSql = sSql & " decode(nvl(PATIENT.ptn_yearage,0),0,decode(nvl(PATIENT.ptn_monthage,0),0,nvl(PATIENT.ptn_dayage,0)||' Days',PATIENT.ptn_monthage|| ' Months'),PATIENT.ptn_yearage||' Years') age "
            sSql = sSql & " from DHPO_LOG,PATIENT,DOCTOR,salutation  where DHPO_LOG.DLC_Ptno=PATIENT.pt_no and DHPO_LOG.DLC_DOCODE=DOCTOR.Do_COde and nvl(DLC_Status,'N')='N' and PATIENT.sa_code = salutation.sa_code "
            sSql = sSql & " and DHPO_LOG.DLC_mhcode='" & HttpContext.Current.Session("HoCode") & "' "
            If PtNo <> "" Then sSql = sSql & " and DHPO_LOG.DLC_Ptno='" & PtNo & "' "
            If DoCode <> "" Then sSql = sSql & " and DHPO_LOG.DLC_DOCODE='" & DoCode & "' "
            If VscSlno <> "" Then sSql = sSql & " and DHPO_LOG.DLC_VSCSLNO='" & VscSlno & "' "
            ' The date range applies only when both dates differ from the default Nothing value;
            ' giving just one date adds no date filter.
            If FromDate <> Nothing And ToDate <> Nothing Then sSql = sSql & " and DHPO_LOG.DLD_VSDDATE between TO_DATE('" & FromDate.ToString("dd/MM/yyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and TO_DATE('" & ToDate.ToString("dd/MM/yyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ' The name filter is a case-insensitive prefix match, so "ab" becomes LIKE 'AB%'.
            If PtName.Trim <> "" Then sSql = sSql & " and upper(Ptc_PtName) like '" & PtName.ToUpper.Replace("'", "''") & "%' "
            sSql = sSql & " Order by DLD_EDTDATE DESC,DLC_Ptno "
            cmd.CommandText = sSql
            Using rd As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(rd)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get GetERxLog.", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Closes every open log entry for the patient, doctor and visit by setting DLC_Status to 'Y',
    ''' which removes them from GetERxLog.
    ''' </summary>
    Public Function UpdateERxLog(ByVal PtNo As String, ByVal DoCode As String, ByVal VscSlno As String) As Boolean
        Dim c As New AppSettings
        Dim trans As OleDb.OleDbTransaction
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            trans = cn.BeginTransaction
            cmd.Transaction = trans
            sSql = "Update DHPO_LOG set DLC_Status='Y' where "
            sSql = sSql & " DHPO_LOG.DLC_Ptno='" & PtNo & "' "
            sSql = sSql & " and DHPO_LOG.DLC_DOCODE='" & DoCode & "' "
            sSql = sSql & " and DHPO_LOG.DLC_VSCSLNO='" & VscSlno & "' "
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()
            trans.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed on UpdateERxLog", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the first drug request for the patient, visit and doctor, then reads ERC_PHDOWNLOADED
    ''' on the newest upload linked to it. Returns True only for 'Y'; no request, no linked upload
    ''' or any other flag value gives False. The method only reads, so the transaction is never
    ''' committed and ends with the disposed connection.
    ''' </summary>
    Public Function CheckErxPriorReqSend(ByVal ptno As String, ByVal vscSlno As String, ByVal doCode As String) As Boolean
        Dim c As New AppSettings
        Dim trans As OleDb.OleDbTransaction
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dtData As New DataTable
        Dim dtResult As New DataTable

        Try
            cn.ConnectionString = c.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            trans = cn.BeginTransaction
            cmd.Transaction = trans

            Dim sSql As String
            Dim _DRSLNO As String
            sSql = "select DR_SLNO from PATDRGREQMST where PT_NO ='" & ptno & "' and   "
            sSql = sSql & " VSC_SLNO='" & vscSlno & "'"
            sSql = sSql & "AND DO_CODE='" & doCode & "'"
            cmd.CommandText = sSql
            Using rd As OleDb.OleDbDataReader = cmd.ExecuteReader
                dtData.Load(rd)
            End Using
            If dtData.Rows.Count > 0 Then
                _DRSLNO = dtData.Rows(0)("DR_SLNO").ToString
            Else
                Return False
            End If

            Dim _ERC_PHDOWNLOADED As String

            sSql = "select  nvl(ERC_PHDOWNLOADED,'N') ERC_PHDOWNLOADED from ERXUPLOADMAST  WHERE "
            ' nvl makes a null flag read as 'N'.
            sSql = sSql & " ERXUPID in (Select max(ERXUPID) ERXUPID from erxuploaddetl where DR_SLNO='" & _DRSLNO & "')"
            cmd.CommandText = sSql
            Using rd As OleDb.OleDbDataReader = cmd.ExecuteReader
                dtResult.Load(rd)
            End Using
            If dtResult.Rows.Count > 0 Then
                _ERC_PHDOWNLOADED = dtResult.Rows(0)("ERC_PHDOWNLOADED").ToString
            Else
                Return False
            End If

            If _ERC_PHDOWNLOADED = "Y" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Dim CurrentMethod As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod
            c.SaveTextToFile("Method : " & CurrentMethod.DeclaringType.Name & " : " & CurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & CurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed on SaveERxLog", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

#End Region

End Class
