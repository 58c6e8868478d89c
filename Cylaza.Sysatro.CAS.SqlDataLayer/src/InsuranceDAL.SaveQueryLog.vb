' Records an insurance query, reply or status change for a request and stores its attached files,
' all inside one OLE DB transaction. SaveQueryLog first stamps the status flag on the master row
' chosen by Type, then locks INS_QUERY so that sequence numbers are read and written one save at a
' time. Flag "W" then writes file rows to INS_FILEDETL. The other query flags log the ask or reply
' text in INS_QUERY and add patdocumentdetl rows when file names are passed. Any other flag only
' stores documents. Most values are built into the SQL text through QueryLogText, while the
' INS_QUERY text travels as one positional parameter, and session values supply the hospital code,
' user code and central-hospital switch.
#Region " Imports "

Imports System.Data
Imports System.Math
Imports System.Data.SqlClient
Imports System.Web
Imports FentaVo.Sysatro.CAS.Core


#End Region

Partial Public Class InsuranceDAL

#Region "Save Query Log"
    ''' <summary>
    ''' Returns True only after the transaction commits; any exception rolls back, is logged and
    ''' yields False. FileUrl and Filepath are "~"-separated lists, Flag picks the action and Type
    ''' picks the master table. _Billtype and Flag2 decide which admission, visit and patient keys
    ''' go on document rows.
    ''' </summary>
    Public Function SaveQueryLog(ByVal Slno As String, ByVal Type As String, ByVal Flag As String, ByVal Query As String, ByVal DoCode As String, ByVal PtNo As String, ByVal AskTo As String, Optional ByVal FileUrl As String = "", Optional ByVal _Billtype As String = "OP", Optional ByVal Patslno As String = "", Optional ByVal Flag2 As String = "Proc", Optional ByVal Filepath As String = "") As Boolean
        Dim Trans As OleDb.OleDbTransaction
        Dim Appset As New AppSettings
        Dim FileArr As String()
        Dim FileArrP As String()
        Dim HideCentral As Object
        Dim DBConnection As New OleDb.OleDbConnection
        Dim DBCommand As New OleDb.OleDbCommand
        Dim QueryStr As String = ""
        Dim FLen As Integer
        Dim FLenP As Integer
        Dim bln As Boolean
        Dim Seq As Integer
        Dim SeqNo As Integer
        Dim Lini As Integer
        Dim DtQuery As System.Data.DataTable
        Dim Msg As String
        DtQuery = New System.Data.DataTable
        FLen = 0
        FLenP = 0
        ' Msg keeps the original one-letter flag, because Flag is rewritten to words further down
        ' and INS_FILEDETL stores the letter as IDC_STATUS.
        Msg = Flag
        Try
            DBConnection.ConnectionString = Appset.GetConnectionString
            DBConnection.Open()
            DBCommand.Connection = DBConnection
            ' Every statement below runs on this one transaction, so a failure in any later insert
            ' also undoes the status update and all earlier rows.
            Trans = DBConnection.BeginTransaction
            DBCommand.Transaction = Trans
            DBCommand.Parameters.Clear()
            ' A session value of "Y" makes document rows carry the session hospital code and
            ' narrows the visit update to that hospital; otherwise MH_CODE is left null on those
            ' rows.
            HideCentral = HttpContext.Current.Session("CentralHospital")
            ' FLen stays 0 when no file names are passed. For example, "a.pdf~b.pdf~" splits into
            ' three pieces, the last one empty, giving FLen 3.
            If FileUrl <> "" Then
                FileArr = FileUrl.Split("~"c)
                FLen = FileArr.Length
            End If

            ' Filepath is split the same way into FLenP; an empty or Nothing value leaves FLenP at
            ' 0 and FileArrP unassigned.
            If Filepath IsNot Nothing AndAlso Filepath <> "" Then
                FileArrP = Filepath.Split("~"c)
                FLenP = FileArrP.Length
            End If
            ' Only these five flags update a master status and write INS_QUERY or INS_FILEDETL;
            ' any other flag falls to the branch further down that only stores documents when
            ' FileUrl is given.
            If Flag = "Q" Or Flag = "D" Or Flag = "I" Or Flag = "E" Or Flag = "W" Then
                ' R updates INSPROCREQMST, S THEATBOOK, P INSPREREQMST and T patsurreqmast; any
                ' other Type updates no master row but still goes on to the logging below.
                If Type = "R" Then 'Process Request
                    QueryStr = " UPDATE INSPROCREQMST  SET INC_CLOSE='" & QueryLogText(Flag) & "' "
                    If FileUrl <> "" Then
                        ' Only the first piece of the "~" list is kept here as the claim form
                        ' path.
                        QueryStr += "   , INC_CLAIMFORMPATH = '" & QueryLogText(FileArr(0)) & "' "
                    End If
                    QueryStr += " WHERE INC_SLNO = '" & QueryLogText(Slno) & "' "
                    DBCommand.CommandText = QueryStr
                    DBCommand.ExecuteNonQuery()
                ElseIf Type = "S" Then
                    QueryStr = " UPDATE THEATBOOK  SET INS_STATUS='" & QueryLogText(Flag) & "' "
                    If FileUrl <> "" Then
                        QueryStr += " ,TBC_CLAIMFORMPATH ='" & QueryLogText(FileArr(0)) & "' "
                    End If
                    QueryStr += " WHERE TB_SLNO = '" & QueryLogText(Slno) & "' "
                    DBCommand.CommandText = QueryStr
                    DBCommand.ExecuteNonQuery()
                ElseIf Type = "P" Then 'preauth
                    QueryStr = " UPDATE INSPREREQMST  SET INSPRE_STATUS='" & QueryLogText(Flag) & "' "
                    If FileUrl <> "" Then
                        QueryStr += "   , INC_CLAIMFORMPATH = '" & QueryLogText(FileArr(0)) & "' "
                    End If
                    If Filepath IsNot Nothing AndAlso Filepath <> "" Then
                        ' For P rows the first Filepath piece is also recorded as the send file
                        ' path.
                        QueryStr += "   , INC_SENDFILEPATH = '" & QueryLogText(FileArrP(0)) & "' "
                    End If
                    QueryStr += " WHERE INSPRE_SLNO = '" & QueryLogText(Slno) & "' "
                    DBCommand.CommandText = QueryStr
                    DBCommand.ExecuteNonQuery()
                ElseIf Type = "T" Then 'SurgeryReq
                    QueryStr = " UPDATE patsurreqmast  SET INS_STATUS='" & QueryLogText(Flag) & "' "
                    QueryStr += " WHERE SR_SLNO = '" & QueryLogText(Slno) & "' "
                    DBCommand.CommandText = QueryStr
                    DBCommand.ExecuteNonQuery()
                End If
                ' Held until commit or rollback, so concurrent saves read the next IQN_SEQUENCE
                ' below one after another.
                DBCommand.CommandText = "LOCK TABLE INS_QUERY IN EXCLUSIVE MODE"
                DBCommand.ExecuteNonQuery()
                ' Flag "W" writes only INS_FILEDETL rows from Filepath, with Query saved as their
                ' remarks; it adds no INS_QUERY row and no patdocumentdetl row.
                If Flag = "W" Then
                    If Flag = "W" Then
                        ' The next number is one above the highest sequence already used in either
                        ' INS_QUERY or INS_FILEDETL for this Type and Slno. For example, INS_QUERY
                        ' at 3 and INS_FILEDETL at 5 give 4 and 6, so the result is 6; with no
                        ' rows at all it is 1.
                        QueryStr = "SELECT MAX(IQN_SEQUENCE)IQN_SEQUENCE FROM ( "
                        QueryStr &= " SELECT NVL(MAX(NVL(IQN_SEQUENCE,0)),0)+1 IQN_SEQUENCE FROM INS_QUERY WHERE IQC_TYPE='" & QueryLogText(Type) & "' AND IQC_SLNO='" & QueryLogText(Slno) & "' "
                        QueryStr &= " union all "
                        QueryStr &= " SELECT NVL(MAX(NVL(IDN_SEQUENCE,0)),0)+1 IQN_SEQUENCE FROM INS_FILEDETL WHERE IDC_TYPE='" & QueryLogText(Type) & "' AND IQC_SLNO='" & QueryLogText(Slno) & "' "
                        QueryStr &= " )"
                        DBCommand.CommandText = QueryStr
                        ' Both variables start from the same value: SeqNo stays fixed for every
                        ' row as IDN_QUERYSEQUENCE, while Seq rises by one per file as
                        ' IDN_SEQUENCE.
                        SeqNo = CInt(DBCommand.ExecuteScalar)
                        Seq = CInt(DBCommand.ExecuteScalar)
                    End If
                    ' The loop stops one short of the piece count, so the piece after the last "~"
                    ' is not inserted. For example, "a.pdf~b.pdf~" gives FLenP 3 and inserts a.pdf
                    ' and b.pdf, while a single name with no "~" gives FLenP 1 and inserts
                    ' nothing.
                    For Lini = 0 To FLenP - 2
                        QueryStr = " Insert into ins_filedetl (IQC_SLNO,IDC_TYPE,IDD_DATE,IDC_STATUS,IDN_SEQUENCE,MH_CODE,IDN_QUERYSEQUENCE"
                        If Filepath IsNot Nothing AndAlso Filepath <> "" Then
                            QueryStr &= ",IDC_FILEPATH"
                        End If
                        If Flag = "W" Then
                            QueryStr &= " ,IDC_Remarks"
                        End If
                        ' IDC_STATUS gets the one-letter flag from Msg, and MH_CODE gets the
                        ' session hospital code.
                        QueryStr &= "  ) values('" & QueryLogText(Slno) & "','" & QueryLogText(Type) & "',sysdate,'" & QueryLogText(Msg) & "','" & Seq & "','" & QueryLogText(HttpContext.Current.Session("HOCODE").ToString.Trim) & "','" & SeqNo & "' "
                        If Filepath IsNot Nothing AndAlso Filepath <> "" Then
                            QueryStr &= " ,'" & QueryLogText(FileArrP(Lini)) & "'"
                        End If
                        If Flag = "W" Then
                            QueryStr &= " ,'" & QueryLogText(Query) & "'"
                        End If
                        QueryStr &= " )"
                        DBCommand.CommandText = QueryStr
                        DBCommand.ExecuteNonQuery()
                        Seq += 1
                    Next
                Else
                    If FileUrl <> "" Then
                        Dim FilePresent As Integer = 0
                        If FilePresent = 0 Then
                            ' Same stop-one-short rule as the file loop: the piece after the last
                            ' "~" is skipped, and a single name with no "~" inserts no document
                            ' row here.
                            For Lini = 0 To FLen - 2
                                QueryStr = " Insert into patdocumentdetl (IP_NO,PDD_DATE,PT_NO,VSC_SLNO,PTC_FILENAME,ID_CODE,PTC_IDNUMBER,PDN_SLNO,MH_CODE)"
                                QueryStr += " values( "
                                ' An IP bill stores Patslno as IP_NO, and an OP bill takes
                                ' VSC_SLNO from INSPROCREQMST instead; any other bill type leaves
                                ' both null.
                                If _Billtype = "IP" Then 'Added on 04032015
                                    QueryStr += " '" & QueryLogText(Patslno) & "',"
                                Else
                                    QueryStr += " null,"
                                End If
                                QueryStr += " sysdate,"
                                ' Flag2 picks the table whose row for Slno supplies the patient
                                ' number.
                                If Flag2 = "Proc" Then
                                    QueryStr += " (select Pt_no from INSPROCREQMST where INC_SLNO='" & QueryLogText(Slno) & "'),"
                                ElseIf Flag2 = "Surgery" Then
                                    QueryStr += "(select Pt_no from  TheatBook where  TB_SLNO='" & QueryLogText(Slno) & "'),"
                                ElseIf Flag2 = "SurgeryReq" Then
                                    QueryStr += " (select Pt_no from  patsurreqmast where  SR_SLNO='" & QueryLogText(Slno) & "') , "
                                End If
                                If _Billtype = "OP" Then 'Added on 04032015
                                    QueryStr += " (select inc_vscslno from INSPROCREQMST where INC_SLNO='" & QueryLogText(Slno) & "'),"
                                Else
                                    QueryStr += " null ,"
                                End If
                                ' ID_CODE is looked up in insuranceparam for the session hospital
                                ' code, and PTC_IDNUMBER is left null.
                                QueryStr += " '" & QueryLogText(FileArr(Lini)) & "',(select INC_CLAIMIDCODE from insuranceparam where MH_CODE='" & QueryLogText(HttpContext.Current.Session("HOCODE").ToString.Trim) & "'),null,"
                                ' PDN_SLNO is one above the current table maximum, read inside the
                                ' insert. Rows inserted earlier in this transaction count, so with
                                ' 120 as the highest the first pass gets 121 and the next 122.
                                QueryStr += " (Select nvl(max(PDN_SLNO),0)+1 from patdocumentdetl) "
                                If HideCentral = "Y" Then
                                    QueryStr += ",'" & QueryLogText(HttpContext.Current.Session("HOCODE").ToString.Trim) & "' "
                                Else
                                    QueryStr += ", null "
                                End If
                                QueryStr += " ) "
                                DBCommand.CommandText = QueryStr
                                DBCommand.ExecuteNonQuery()
                            Next
                        End If
                        ' Only Flag2 "Proc" marks the visit linked to the process request with
                        ' VSC_INSCLAIMFORM 'Y'.
                        If Flag2 = "Proc" Then
                            QueryStr = "Update visitdetl set VSC_INSCLAIMFORM='Y' where "
                            QueryStr += " PT_NO=(select Pt_no from INSPROCREQMST where INC_SLNO='" & QueryLogText(Slno) & "') and  "
                            If HideCentral = "Y" Then
                                QueryStr += "  MH_CODE= '" & QueryLogText(HttpContext.Current.Session("HOCODE").ToString.Trim) & "' and  "
                            End If
                            QueryStr += "  VSC_SLNO=(select inc_vscslno from INSPROCREQMST where INC_SLNO='" & QueryLogText(Slno) & "')"
                            DBCommand.CommandText = QueryStr
                            DBCommand.ExecuteNonQuery()
                        End If
                    End If

                    ' From here on Flag holds the word form that the INS_QUERY branches test, and
                    ' the one-letter value remains in Msg.
                    If Flag = "Q" Then
                        Flag = "Asked"
                    ElseIf Flag = "D" Then
                        Flag = "Reply"
                    ElseIf Flag = "I" Then
                        Flag = "iAsked"
                    ElseIf Flag = "E" Then
                        Flag = "iReply"
                    End If

                    Dim Dt1 As New System.Data.DataTable
                    ' OLE DB binds "?" by position, so the one marker in each INS_QUERY statement
                    ' below takes this parameter whatever its name; it carries Query as the ask or
                    ' reply text.
                    Dim Param As New OleDb.OleDbParameter("?", OleDb.OleDbType.VarChar)
                    ' Unlike the "W" branch, the file side here reads IDN_QUERYSEQUENCE, so the
                    ' next number follows both logged queries and the query numbers stamped on
                    ' file rows. For example, INS_QUERY at 2 and file rows tied to query 3 give 4.
                    QueryStr = "SELECT MAX(IQN_SEQUENCE)IQN_SEQUENCE FROM ( "
                    QueryStr &= " SELECT NVL(MAX(NVL(IQN_SEQUENCE,0)),0)+1 IQN_SEQUENCE FROM INS_QUERY WHERE IQC_TYPE='" & QueryLogText(Type) & "' AND IQC_SLNO='" & QueryLogText(Slno) & "' "
                    QueryStr &= " union all "
                    QueryStr &= " SELECT NVL(MAX(NVL(IDN_QUERYSEQUENCE,0)),0)+1 IQN_SEQUENCE FROM INS_FILEDETL WHERE IDC_TYPE='" & QueryLogText(Type) & "' AND IQC_SLNO='" & QueryLogText(Slno) & "' "
                    QueryStr &= " )"
                    DBCommand.CommandText = QueryStr
                    SeqNo = CInt(DBCommand.ExecuteScalar)
                    Seq = SeqNo
                    ' SeqNo 1 means neither table holds anything for this Type and Slno, so the
                    ' first log row is inserted directly.
                    If SeqNo = 1 Then
                        '===================================================================
                        QueryStr = " INSERT INTO INS_QUERY(IQC_SLNO,IQC_TYPE, "
                        ' An ask fills the ask text, asking user, ask date and addressee; a reply
                        ' fills the reply text, replying user and reply date, leaving the other
                        ' side null.
                        If Flag = "Asked" Or Flag = "iAsked" Then
                            QueryStr &= "IQC_QUERYASK,IQC_US_CODE,IQD_ASKEDDATE,IQC_QUERYASKTO,"
                        ElseIf Flag = "Reply" Or Flag = "iReply" Then
                            QueryStr &= "IQC_QUERYREPLID,IQC_RUSCODE,IQD_REPLIEDDATE,"
                        End If
                        QueryStr &= "IQC_QUERYTYPE,IQD_EDDATE,IQN_SEQUENCE,MH_CODE,IQC_USERTYPE,DO_CODE,PT_NO) "
                        QueryStr &= " VALUES('" & QueryLogText(Slno) & "','" & QueryLogText(Type) & "', "
                        If Flag = "Asked" Or Flag = "iAsked" Then
                            QueryStr &= "?,'" & QueryLogText(HttpContext.Current.Session("UserCode").ToString.Trim) & "',SYSDATE,'" & QueryLogText(AskTo) & "',"
                        ElseIf Flag = "Reply" Or Flag = "iReply" Then
                            QueryStr &= "?,'" & QueryLogText(HttpContext.Current.Session("UserCode").ToString.Trim) & "',SYSDATE, "
                        End If
                        ' IQC_QUERYTYPE is "E" for Asked and Reply and "I" for iAsked and iReply.
                        If Flag = "Asked" Or Flag = "Reply" Then
                            QueryStr &= "'E',"
                        Else
                            QueryStr &= "'I',"
                        End If
                        ' IQC_USERTYPE is always "I" here, and IQN_SEQUENCE gets SeqNo.
                        QueryStr &= "SYSDATE,'" & SeqNo & "','" & QueryLogText(HttpContext.Current.Session("HoCode").ToString.Trim) & "','I','" & QueryLogText(DoCode) & "','" & QueryLogText(PtNo) & "') "
                        If Flag = "Asked" Or Flag = "iAsked" Then
                            Param.Value = Query
                        ElseIf Flag = "Reply" Or Flag = "iReply" Then
                            Param.Value = Query
                        End If
                        DBCommand.CommandText = QueryStr
                        DBCommand.Parameters.Add(Param)
                        DBCommand.ExecuteNonQuery()
                        '===================================================================
                    Else
                        ' Reads the row one below the next sequence, limited to the session
                        ' hospital, to see whether it still has an empty side.
                        QueryStr = " SELECT IQC_QUERYASK,IQC_QUERYREPLID,IQN_SEQUENCE  FROM INS_QUERY WHERE IQC_TYPE='" & QueryLogText(Type) & "' AND IQC_SLNO='" & QueryLogText(Slno) & "' "
                        QueryStr &= " AND IQN_SEQUENCE='" & SeqNo - 1 & "'  "
                        QueryStr &= " AND MH_CODE='" & QueryLogText(HttpContext.Current.Session("HoCode").ToString.Trim) & "' "
                        DBCommand.CommandText = QueryStr
                        Using RdrNew As OleDb.OleDbDataReader = DBCommand.ExecuteReader
                            Dt1.Load(RdrNew)
                        End Using
                        If Dt1.Rows.Count > 0 Then
                            ' When that row lacks its ask or its reply, the new text goes into it
                            ' instead of a new row. For example, row 2 holds an ask with no reply;
                            ' a reply then computes SeqNo 3, finds row 2 open and fills its reply.
                            ' An ask on such a row replaces its ask text.
                            If IsDBNull(Dt1.Rows(0)("IQC_QUERYASK")) = True Or IsDBNull(Dt1.Rows(0)("IQC_QUERYREPLID")) = True Then
                                SeqNo = CInt(Dt1.Rows(0)("IQN_SEQUENCE"))
                                Seq = SeqNo
                                QueryStr = " UPDATE INS_QUERY SET IQD_EDDATE=SYSDATE,  "
                                If Flag = "Asked" Or Flag = "iAsked" Then
                                    QueryStr &= " IQC_US_CODE='" & QueryLogText(HttpContext.Current.Session("UserCode").ToString.Trim) & "',"
                                    QueryStr &= " IQC_QUERYASK=?, "
                                    QueryStr &= " IQD_ASKEDDATE=SYSDATE, "
                                    QueryStr &= " IQC_QUERYASKTO='" & QueryLogText(AskTo) & "', "
                                ElseIf Flag = "Reply" Or Flag = "iReply" Then
                                    QueryStr &= " IQC_RUSCODE='" & QueryLogText(HttpContext.Current.Session("UserCode").ToString.Trim) & "',"
                                    QueryStr &= " IQC_QUERYREPLID=?, "
                                    QueryStr &= " IQD_REPLIEDDATE=SYSDATE, "

                                End If
                                If Flag = "Asked" Or Flag = "Reply" Then
                                    QueryStr &= "IQC_QUERYTYPE='E',"
                                Else
                                    QueryStr &= "IQC_QUERYTYPE='I',"
                                End If
                                QueryStr &= "DO_CODE='" & QueryLogText(DoCode) & "',"
                                QueryStr &= "PT_NO='" & QueryLogText(PtNo) & "'"
                                ' The update targets the found row by its own sequence, Type, Slno
                                ' and hospital.
                                QueryStr &= " WHERE IQC_SLNO='" & QueryLogText(Slno) & "' AND IQN_SEQUENCE='" & SeqNo & "' AND IQC_TYPE='" & QueryLogText(Type) & "'   "
                                QueryStr &= " AND MH_CODE='" & QueryLogText(HttpContext.Current.Session("HoCode").ToString.Trim) & "' "
                                If Flag = "Asked" Or Flag = "iAsked" Then
                                    Param.Value = Query
                                ElseIf Flag = "Reply" Or Flag = "iReply" Then
                                    Param.Value = Query
                                End If
                            Else
                                ' The previous row has both sides filled, so a new row is inserted
                                ' at SeqNo.
                                QueryStr = " INSERT INTO INS_QUERY(IQC_SLNO,IQC_TYPE, "
                                If Flag = "Asked" Or Flag = "iAsked" Then
                                    QueryStr &= "IQC_QUERYASK,IQC_US_CODE,IQD_ASKEDDATE,IQC_QUERYASKTO,"
                                ElseIf Flag = "Reply" Or Flag = "iReply" Then
                                    QueryStr &= "IQC_QUERYREPLID,IQC_RUSCODE,IQD_REPLIEDDATE,"
                                End If
                                QueryStr &= "IQC_QUERYTYPE,IQD_EDDATE,IQN_SEQUENCE,MH_CODE,IQC_USERTYPE,DO_CODE,PT_NO) "
                                QueryStr &= " VALUES('" & QueryLogText(Slno) & "','" & QueryLogText(Type) & "', "
                                If Flag = "Asked" Or Flag = "iAsked" Then
                                    QueryStr &= "?,'" & QueryLogText(HttpContext.Current.Session("UserCode").ToString.Trim) & "',SYSDATE,'" & QueryLogText(AskTo) & "',"
                                ElseIf Flag = "Reply" Or Flag = "iReply" Then
                                    QueryStr &= "?,'" & QueryLogText(HttpContext.Current.Session("UserCode").ToString.Trim) & "',SYSDATE,"
                                End If
                                If Flag = "Asked" Or Flag = "Reply" Then
                                    QueryStr &= "'E',"
                                Else
                                    QueryStr &= "'I',"
                                End If
                                QueryStr &= "SYSDATE,'" & SeqNo & "','" & QueryLogText(HttpContext.Current.Session("HoCode").ToString.Trim) & "','I','" & QueryLogText(DoCode) & "','" & QueryLogText(PtNo) & "') "
                                If Flag = "Asked" Or Flag = "iAsked" Then
                                    Param.Value = Query
                                ElseIf Flag = "Reply" Or Flag = "iReply" Then
                                    Param.Value = Query
                                End If
                            End If
                            ' Runs whichever update or insert the branch above built, with Query
                            ' bound to its one marker.
                            DBCommand.CommandText = QueryStr
                            DBCommand.Parameters.Add(Param)
                            DBCommand.ExecuteNonQuery()
                        Else
                            '===================================================================
                            QueryStr = " INSERT INTO INS_QUERY(IQC_SLNO,IQC_TYPE, "
                            ' Reached when no row at SeqNo - 1 exists for this hospital, for
                            ' example when that number belongs only to a file row or to another
                            ' hospital; a new row is inserted at SeqNo.
                            If Flag = "Asked" Or Flag = "iAsked" Then
                                QueryStr &= "IQC_QUERYASK,IQC_US_CODE,IQD_ASKEDDATE,IQC_QUERYASKTO,"
                            ElseIf Flag = "Reply" Or Flag = "iReply" Then
                                QueryStr &= "IQC_QUERYREPLID,IQC_RUSCODE,IQD_REPLIEDDATE,"
                            End If
                            QueryStr &= "IQC_QUERYTYPE,IQD_EDDATE,IQN_SEQUENCE,MH_CODE,IQC_USERTYPE,DO_CODE,PT_NO) "
                            QueryStr &= " VALUES('" & QueryLogText(Slno) & "','" & QueryLogText(Type) & "', "
                            If Flag = "Asked" Or Flag = "iAsked" Then
                                QueryStr &= "?,'" & QueryLogText(HttpContext.Current.Session("UserCode").ToString.Trim) & "',SYSDATE,'" & QueryLogText(AskTo) & "',"
                            ElseIf Flag = "Reply" Or Flag = "iReply" Then
                                QueryStr &= "?,'" & QueryLogText(HttpContext.Current.Session("UserCode").ToString.Trim) & "',SYSDATE,"
                            End If
                            If Flag = "Asked" Or Flag = "Reply" Then
                                QueryStr &= "'E',"
                            Else
                                QueryStr &= "'I',"
                            End If
                            QueryStr &= "SYSDATE,'" & SeqNo & "','" & QueryLogText(HttpContext.Current.Session("HoCode").ToString.Trim) & "','I','" & QueryLogText(DoCode) & "','" & QueryLogText(PtNo) & "') "
                            If Flag = "Asked" Or Flag = "iAsked" Then
                                Param.Value = Query
                            ElseIf Flag = "Reply" Or Flag = "iReply" Then
                                Param.Value = Query
                            End If
                            DBCommand.CommandText = QueryStr
                            DBCommand.Parameters.Add(Param)
                            DBCommand.ExecuteNonQuery()
                            '===================================================================
                        End If


                    End If

                    ' Files sent with a query are numbered after it: the INS_QUERY row written
                    ' above is visible within this transaction, so the new number lies above its
                    ' sequence. For example, a query row at 4 with file rows up to 3 gives 5.
                    If Filepath IsNot Nothing AndAlso Filepath <> "" Then
                        QueryStr = "SELECT MAX(IQN_SEQUENCE)IQN_SEQUENCE FROM ( "
                        QueryStr &= " SELECT NVL(MAX(NVL(IQN_SEQUENCE,0)),0)+1 IQN_SEQUENCE FROM INS_QUERY WHERE IQC_TYPE='" & QueryLogText(Type) & "' AND IQC_SLNO='" & QueryLogText(Slno) & "' "
                        QueryStr &= " union all "
                        QueryStr &= " SELECT NVL(MAX(NVL(IDN_SEQUENCE,0)),0)+1 IQN_SEQUENCE FROM INS_FILEDETL WHERE IDC_TYPE='" & QueryLogText(Type) & "' AND IQC_SLNO='" & QueryLogText(Slno) & "' "
                        QueryStr &= " )"
                        DBCommand.CommandText = QueryStr
                        SeqNo = CInt(DBCommand.ExecuteScalar)
                        Seq = CInt(DBCommand.ExecuteScalar)
                        ' Same loop limits as in the "W" branch; Flag is a word here and never
                        ' "W", so no remarks column is written.
                        For Lini = 0 To FLenP - 2
                            QueryStr = " Insert into ins_filedetl (IQC_SLNO,IDC_TYPE,IDD_DATE,IDC_STATUS,IDN_SEQUENCE,IDC_FILEPATH,MH_CODE,IDN_QUERYSEQUENCE"
                            If Flag = "W" Then
                                QueryStr &= " ,IDC_Remarks"
                            End If
                            QueryStr &= "  ) values('" & QueryLogText(Slno) & "','" & QueryLogText(Type) & "',sysdate,'" & QueryLogText(Msg) & "','" & Seq & "','" & QueryLogText(FileArrP(Lini)) & "','" & QueryLogText(HttpContext.Current.Session("HOCODE").ToString.Trim) & "','" & SeqNo & "' "
                            If Flag = "W" Then
                                QueryStr &= " ,'" & QueryLogText(Query) & "'"
                            End If
                            QueryStr &= " )"
                            DBCommand.CommandText = QueryStr
                            DBCommand.ExecuteNonQuery()
                            Seq += 1
                        Next
                    End If
                End If
            ElseIf FileUrl <> "" Then
                Dim FilePresent As Integer = 0
                If FilePresent = 0 Then
                    ' Max keeps at least one pass, so, unlike the loop for the query flags, a
                    ' single name with no "~" (FLen 1) is still stored; with FLen 3 the passes are
                    ' 0 and 1.
                    For Lini = 0 To Max(FLen - 2, 0)
                        QueryStr = " Insert into patdocumentdetl (IP_NO,PDD_DATE,PT_NO,VSC_SLNO,PTC_FILENAME,ID_CODE,PTC_IDNUMBER,PDN_SLNO,MH_CODE)"
                        QueryStr += " values( "
                        If _Billtype = "IP" Then
                            QueryStr += " '" & QueryLogText(Patslno) & "',"
                        Else
                            QueryStr += " null,"
                        End If
                        QueryStr += " sysdate,"
                        If Flag2 = "Proc" Then
                            QueryStr += " (select Pt_no from INSPROCREQMST where INC_SLNO='" & QueryLogText(Slno) & "'),"
                        ElseIf Flag2 = "Surgery" Then
                            QueryStr += "(select Pt_no from  TheatBook where  TB_SLNO='" & QueryLogText(Slno) & "'),"
                        ElseIf Flag2 = "SurgeryReq" Then
                            QueryStr += " (select Pt_no from  patsurreqmast where  SR_SLNO='" & QueryLogText(Slno) & "') , "
                        End If
                        If _Billtype = "OP" Then
                            QueryStr += " (select inc_vscslno from INSPROCREQMST where INC_SLNO='" & QueryLogText(Slno) & "'),"
                        Else
                            QueryStr += " null ,"
                        End If
                        QueryStr += " '" & QueryLogText(FileArr(Lini)) & "',(select INC_CLAIMIDCODE from insuranceparam where MH_CODE='" & QueryLogText(HttpContext.Current.Session("HOCODE").ToString.Trim) & "'),null,"
                        QueryStr += " (Select nvl(max(PDN_SLNO),0)+1 from patdocumentdetl) "
                        If HideCentral = "Y" Then
                            QueryStr += ",'" & QueryLogText(HttpContext.Current.Session("HOCODE").ToString.Trim) & "' "
                        Else
                            QueryStr += ", null "
                        End If
                        QueryStr += " ) "
                        DBCommand.CommandText = QueryStr
                        DBCommand.ExecuteNonQuery()
                    Next
                End If
                If Flag2 = "Proc" Then
                    QueryStr = "Update visitdetl set VSC_INSCLAIMFORM='Y' where "
                    QueryStr += " PT_NO=(select Pt_no from INSPROCREQMST where INC_SLNO='" & QueryLogText(Slno) & "') and  "
                    If HideCentral = "Y" Then
                        QueryStr += "  MH_CODE= '" & QueryLogText(HttpContext.Current.Session("HOCODE").ToString.Trim) & "' and  "
                    End If
                    QueryStr += "  VSC_SLNO=(select inc_vscslno from INSPROCREQMST where INC_SLNO='" & QueryLogText(Slno) & "')"
                    DBCommand.CommandText = QueryStr
                    DBCommand.ExecuteNonQuery()
                End If
            End If
            ' Reaching this commit is the only way the method returns True.
            Trans.Commit()
            DBConnection.Close()
            bln = True
        Catch oExp As Exception
            ' Trans is still Nothing if opening the connection or starting the transaction failed,
            ' so the rollback is skipped then.
            If Trans IsNot Nothing Then Trans.Rollback()
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & oExp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oExp, "", "")
            bln = False
        Finally
            ' The Finally block disposes the command and connection on every path, including after
            ' a failed open.
            DBCommand.Dispose()
            DBConnection.Dispose()
        End Try
        Return bln
    End Function

    ''' <summary>
    ''' Doubles each single quote so that a value stays inside the quoted SQL literal it is placed
    ''' in; for example, O'Neil becomes O''Neil. Nothing is returned as an empty string.
    ''' </summary>
    Private Function QueryLogText(ByVal Value As String) As String
        If Value Is Nothing Then
            Return ""
        End If
        Return Value.Replace("'", "''")
    End Function
#End Region

End Class
