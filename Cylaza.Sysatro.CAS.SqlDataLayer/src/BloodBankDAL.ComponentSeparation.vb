' Saves a blood-component separation as one Oracle transaction over an OleDb connection. It first
' restamps the donor's blood group, then writes a BloodComponentStockHeader row and its
' BloodComponentStockDetail rows. A blank editCode means a new record and any other value means an
' edit, while Category decides which columns are written. In the "NS" path the detail rows are
' tied either to the bleeding record or to a master bag, whose status is then set; the "BS"/"OS"
' path stores supplier, lot and screening values instead. Every statement uses positional "?"
' markers, filled in text order through AddSqlTextParameter, and a header-key clash makes the
' method call itself again to take a fresh process code.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb

' ******************************************************************************
'   Namespace       : Cylaza.Sysatro.CAS.SqlDataLayer
'   Classname       : BloodBankDAL
'
' *****************************************************************************

Partial Public Class BloodBankDAL

#Region "Functions Supporting Blood Components Processing"

#Region "Blood Components Seperation"

    ''' <summary>
    ''' Returns an Object, not a Boolean: True once the transaction commits, False after any
    ''' rolled-back failure, or a message string when a detail key already exists, so callers must
    ''' check the value's type as well as its truth. A Category other than "NS", "BS" or "OS" skips
    ''' every header and detail write, yet the donor update still commits and True is returned.
    ''' </summary>
    Public Function InsertBloodComponentsSeperated(ByVal _BloodBankComponentSeperationHEADERDto As BloodBankComponentSeperationHEADERDto, ByVal editCode As String, ByVal Category As String, ByVal AddMasterID As Boolean, ByVal MasterID As String, ByVal MasterBag As String, ByVal SeperationFinished As Boolean, ByVal MHCODE As String)
        ' AppSettings supplies both the connection string and the log writer used in the Catch
        ' block.
        Dim appset As New AppSettings
        Dim returnValue As Object
        Dim dtCheck As DataTable

        ' Connection and Command live for the whole call and are disposed only in Finally,
        ' including on the early returns from Catch.
        Dim Connection As New OleDbConnection
        Dim Command As New OleDbCommand
        Dim transaction As System.Data.OleDb.OleDbTransaction
        Dim sqlstr As String = ""
        Dim BleedGroup As String = ""
        dtCheck = New DataTable
        Dim flag As Integer = 0
        Dim newRecord As Boolean = True

        Connection.ConnectionString = appset.GetConnectionString
        Connection.Open()
        Command.Connection = Connection
        ' Every statement below runs on this one transaction, so a failure at any step undoes the
        ' donor update, the header and all detail rows together.
        transaction = Connection.BeginTransaction
        Command.Transaction = transaction

        Try

            ' Parameters are cleared before each statement because OleDb binds "?" markers by
            ' position, not by name, and leftover values from an earlier statement would shift
            ' every binding.
            Command.Parameters.Clear()
            ' Restamps group, group name and Rh type on each Donorlist row whose code is linked to
            ' this bleed code and MH_CODE in BloodBankBleedingDetails. It runs for inserts and
            ' edits alike, and it matches no donor when the bleed code is blank or unknown.
            sqlstr = "update Donorlist set "
            sqlstr = sqlstr & "DNC_GROUP=?, "
            AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.BloodGroup)
            sqlstr = sqlstr & "BGC_NAME=?, "
            AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.NameBloodGroup)
            sqlstr = sqlstr & "BGC_RHTYPE=? where DNC_CODE In (Select BBBD_DONORID "
            AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.RHtypeBloodGroup)
            ' Five markers take five parameters in this order: group, group name, Rh type, trimmed
            ' bleed code, MHCODE.
            sqlstr = sqlstr & "From BloodBankBleedingDetails Where BBBD_BLEEDEDCODE=? and MH_CODE=?) "
            AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.BleedCode.Trim)
            AddSqlTextParameter(Command, MHCODE)
            Command.CommandText = sqlstr
            Command.ExecuteNonQuery()

            ' BleedGroup stays empty when there is no bleed code. It feeds BCSH_BG_CODE only for
            ' detail rows written while AddMasterID is False.
            If Len(_BloodBankComponentSeperationHEADERDto.BleedCode) > 0 Then
                BleedGroup = BloofGroupFRMbleedCode(_BloodBankComponentSeperationHEADERDto.BleedCode.Trim, MHCODE)
            End If

            ' A blank or all-space editCode means a brand-new separation; any other value is taken
            ' as an existing header code.
            If editCode.Trim.Length = 0 Then

                If Category = "NS" Then

                    Command.Parameters.Clear()
                    ' The next process code is the highest numeric code plus one, and nvl gives 1
                    ' for an empty table. For example, stored codes "7", "41" and "9" give 42,
                    ' because to_number compares them as numbers rather than as text. If the
                    ' resulting key is already taken when the header is inserted, the
                    ' BcomponentSH_pk branch in Catch retries with a freshly read number.
                    sqlstr = "select (nvl(max(to_number(BCSH_ProcessCode)),0)+1) NextID from BloodComponentStockHeader"
                    Command.CommandText = sqlstr
                    ' CInt converts the scalar to Integer; a value outside Integer range throws
                    ' and rolls everything back.
                    Dim currCounter As Integer = CInt(Command.ExecuteScalar)

                    sqlstr = ""
                    ' The new code is written back into the DTO, so the caller can read it after
                    ' the call and the detail inserts below reuse it.
                    _BloodBankComponentSeperationHEADERDto.ProcessCode = CStr(currCounter)
                    Command.Parameters.Clear()
                    sqlstr = "insert into BloodComponentStockHeader(BCSH_ProcessCode,BCSH_ProcessDate,BCSH_ProcessBy,BCSH_BleedCode,MH_CODE,BCSH_UserCode,BCSH_LOTNO) values('"
                    sqlstr = sqlstr & _BloodBankComponentSeperationHEADERDto.ProcessCode & "', "
                    ' The stored process time joins the DTO's date part with the current clock
                    ' time, so any time of day held in ProcessDate is discarded. Both parts are
                    ' formatted to fit the to_date mask.
                    sqlstr = sqlstr & "to_date('" & _BloodBankComponentSeperationHEADERDto.ProcessDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                    ' Markers here must follow the column list: ProcessBy, BleedCode, MHCODE,
                    ' UserCode, LotNo. The process code and the date are literals and take no
                    ' marker.
                    sqlstr = sqlstr & "?, "
                    AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.ProcessBy.Trim)
                    sqlstr = sqlstr & "?, "
                    AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.BleedCode)
                    sqlstr = sqlstr & "?, "
                    AddSqlTextParameter(Command, MHCODE)
                    sqlstr = sqlstr & "?,"
                    AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.UserCode)
                    sqlstr = sqlstr & "?)"
                    AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.LotNo)

                    Command.CommandText = sqlstr
                    Command.ExecuteNonQuery()

                    sqlstr = ""

                    ' Writes one detail row per component, all under the new process code; an
                    ' empty ComponentList leaves a header with no details.
                    For Each univItem As BloodBankComponentSeperationDETAILDto In _BloodBankComponentSeperationHEADERDto.ComponentList
                        Command.Parameters.Clear()
                        sqlstr = "insert into BloodComponentStockDetail(BCSD_HeaderCode,BCSD_SortOrder,BCSD_Component,BCSD_Type,BCSD_BagNo,BCSD_FinalBagNo,BCSD_BloodVolume,BCSD_BloodPer,BCSH_ExpiryDate,BCSD_ExpiryPeriodDays,BCSD_Remarks, BCSD_RackID,MH_CODE, BCSH_BG_CODE,BCSD_SEGMENTNO,BCSD_BLEEDDATE, BCSC_HEADERCODEMAST, BCSC_FINALBAGNOMAST,BCSH_LOTNO) values('"
                        sqlstr = sqlstr & _BloodBankComponentSeperationHEADERDto.ProcessCode & "', "
                        ' SortOrder, BloodVolume, BloodPer and ExpiryPeriodDays are written into
                        ' the text as literals, so they use no "?" slot and must not be counted
                        ' when matching markers to parameters.
                        sqlstr = sqlstr & univItem.SortOrder & ", "
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.Component)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.Type)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.BagNo)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.FinalBagNo)
                        sqlstr = sqlstr & univItem.BloodVolume & ", "
                        sqlstr = sqlstr & univItem.BloodPer & ", "
                        ' Expiry uses the item's date with the current time of day, the same
                        ' pattern as the header's process date. BCSD_BLEEDDATE further on keeps
                        ' the item's full date and time.
                        sqlstr = sqlstr & "to_date('" & univItem.ExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                        sqlstr = sqlstr & univItem.ExpiryPeriodDays & ", "
                        sqlstr = sqlstr & "?, " 'univItem.Remarks
                        ' Remarks is bound as LongVarChar directly rather than through
                        ' AddSqlTextParameter, so it does not go through the
                        ' Nothing-to-empty-string conversion.
                        Dim Param3 As New OleDbParameter("", OleDbType.LongVarChar)
                        Param3.Value = univItem.Remarks
                        Command.Parameters.Add(Param3)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.Rack)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, MHCODE)
                        ' With a master bag, each row takes the item's own group; otherwise every
                        ' row takes the group looked up from the bleed code.
                        If AddMasterID Then
                            sqlstr = sqlstr & "?, "
                            AddSqlTextParameter(Command, univItem.BloodGroup)
                        Else
                            sqlstr = sqlstr & "?, "
                            AddSqlTextParameter(Command, BleedGroup)
                        End If
                        ' The last four markers bind SegmentNo, MasterID, MasterBag and LotNo in
                        ' that order; the bleed date between the first and second is a literal.
                        sqlstr = sqlstr & "?,TO_DATE('" & univItem.BleededDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), ?, ?, ?)"
                        AddSqlTextParameter(Command, univItem.SegmentNo)
                        AddSqlTextParameter(Command, MasterID)
                        AddSqlTextParameter(Command, MasterBag)
                        AddSqlTextParameter(Command, univItem.LotNo)

                        Command.CommandText = sqlstr
                        Command.ExecuteNonQuery()

                    Next

                    ' Without a master bag, the bleeding record is pointed at this process code.
                    ' With one, MasterID and MasterBag must both be non-empty, and
                    ' SeperationFinished then marks the master detail row 'F' or 'M' with the
                    ' matching remark. Any other combination throws, which rolls back everything
                    ' above.
                    If AddMasterID = False Then
                        Command.Parameters.Clear()
                        sqlstr = "update BloodBankBleedingDetails "
                        ' Only the process code is a literal here; the two markers are the trimmed
                        ' bleed code and MHCODE.
                        sqlstr = sqlstr & "set BBBD_ComponentEntryID='" & _BloodBankComponentSeperationHEADERDto.ProcessCode.Trim & "' where BBBD_BLEEDEDCODE=? and MH_CODE=?"
                        AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.BleedCode.Trim)
                        AddSqlTextParameter(Command, MHCODE)
                        Command.CommandText = sqlstr
                        Command.ExecuteNonQuery()
                        sqlstr = ""
                    ElseIf SeperationFinished = True AndAlso Len(MasterID) > 0 AndAlso Len(MasterBag) > 0 Then
                        Command.Parameters.Clear()
                        ' The master row is found among detail rows by its header code, final bag
                        ' number and MH_CODE. If none match, nothing is updated and no error is
                        ' raised.
                        sqlstr = "update BloodComponentStockDetail set BCSD_ISSUEDSTATUS='F', BCSD_Remarks='Completely seperated as components' where BCSD_HeaderCode=? and BCSD_FINALBAGNO=? and MH_CODE=?"
                        AddSqlTextParameter(Command, MasterID)
                        AddSqlTextParameter(Command, MasterBag)
                        AddSqlTextParameter(Command, MHCODE)
                        Command.CommandText = sqlstr
                        Command.ExecuteNonQuery()
                    ElseIf SeperationFinished = False AndAlso Len(MasterID) > 0 AndAlso Len(MasterBag) > 0 Then
                        Command.Parameters.Clear()
                        sqlstr = "update BloodComponentStockDetail set BCSD_ISSUEDSTATUS='M', BCSD_Remarks='Taken as master bag for seperation' where BCSD_HeaderCode=? and BCSD_FINALBAGNO=? and MH_CODE=?"
                        AddSqlTextParameter(Command, MasterID)
                        AddSqlTextParameter(Command, MasterBag)
                        AddSqlTextParameter(Command, MHCODE)
                        Command.CommandText = sqlstr
                        Command.ExecuteNonQuery()
                    Else
                        ' The message is written to the log but is not returned; the caller sees
                        ' only False.
                        Throw New Exception("Invalid Master Bag Details For Seperation")
                    End If


                ElseIf Category = "BS" Or Category = "OS" Then

                    ' The "BS"/"OS" insert numbers the header the same way but stores supplier and
                    ' category instead of lot number. It does no bleeding-record link and no
                    ' master-bag status update.
                    Command.Parameters.Clear()
                    sqlstr = "select (nvl(max(to_number(BCSH_ProcessCode)),0)+1) NextID from BloodComponentStockHeader"
                    Command.CommandText = sqlstr
                    Dim currCounter As Integer = CInt(Command.ExecuteScalar)

                    sqlstr = ""
                    _BloodBankComponentSeperationHEADERDto.ProcessCode = CStr(currCounter)
                    Command.Parameters.Clear()
                    ' Header markers in order: ProcessBy, BleedCode, UserCode, Suppler, MHCODE,
                    ' Category. The category column takes the DTO's Category, not the Category
                    ' argument.
                    sqlstr = "insert into BloodComponentStockHeader(BCSH_ProcessCode,BCSH_ProcessDate,BCSH_ProcessBy,BCSH_BleedCode,BCSH_UserCode, BCSH_SUPPLIERID, MH_CODE, BCSH_CATEGORY) values('"
                    sqlstr = sqlstr & _BloodBankComponentSeperationHEADERDto.ProcessCode & "', "
                    sqlstr = sqlstr & "to_date('" & _BloodBankComponentSeperationHEADERDto.ProcessDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                    sqlstr = sqlstr & "?, "
                    AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.ProcessBy.Trim)
                    sqlstr = sqlstr & "?, "
                    AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.BleedCode)
                    sqlstr = sqlstr & "?, "
                    AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.UserCode)
                    sqlstr = sqlstr & "?, "
                    AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.Suppler)
                    sqlstr = sqlstr & "?, "
                    AddSqlTextParameter(Command, MHCODE)
                    sqlstr = sqlstr & "?)"
                    AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.Category)

                    Command.CommandText = sqlstr
                    Command.ExecuteNonQuery()

                    sqlstr = ""

                    ' Each item supplies its own group, segment, lot and screening values;
                    ' BleedGroup and the master arguments are not used on this path.
                    For Each univItem As BloodBankComponentSeperationDETAILDto In _BloodBankComponentSeperationHEADERDto.ComponentList
                        Command.Parameters.Clear()
                        ' After the literals, markers bind Component, Type, BagNo, FinalBagNo,
                        ' Remarks, Rack, SegmentNo, LotNo, BloodGroup, MHCODE and OSOBScreening.
                        ' Unlike the "NS" insert, MH_CODE comes after the group column here.
                        sqlstr = "insert into BloodComponentStockDetail(BCSD_HeaderCode,BCSD_SortOrder,BCSD_Component,BCSD_Type,BCSD_BagNo,BCSD_FinalBagNo,BCSD_BloodVolume,BCSD_BloodPer,BCSH_ExpiryDate,BCSD_ExpiryPeriodDays,BCSD_Remarks, BCSD_RackID, BCSD_SEGMENTNO, BCSH_LOTNO, BCSH_BG_CODE, MH_CODE, BCSH_OSOBScreening,BCSD_BLEEDDATE) values('"
                        sqlstr = sqlstr & _BloodBankComponentSeperationHEADERDto.ProcessCode & "', "
                        sqlstr = sqlstr & univItem.SortOrder & ", "
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.Component)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.Type)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.BagNo)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.FinalBagNo)
                        sqlstr = sqlstr & univItem.BloodVolume & ", "
                        sqlstr = sqlstr & univItem.BloodPer & ", "
                        sqlstr = sqlstr & "to_date('" & univItem.ExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                        sqlstr = sqlstr & univItem.ExpiryPeriodDays & ", "
                        sqlstr = sqlstr & "? , " 'univItem.Remarks
                        Dim Param4 As New OleDbParameter("", OleDbType.LongVarChar)
                        Param4.Value = univItem.Remarks
                        Command.Parameters.Add(Param4)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.Rack)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.SegmentNo)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.LotNo)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.BloodGroup)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, MHCODE)
                        sqlstr = sqlstr & "?,TO_DATE('" & univItem.BleededDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'))"
                        AddSqlTextParameter(Command, univItem.OSOBScreening)

                        Command.CommandText = sqlstr
                        Command.ExecuteNonQuery()

                    Next

                End If

            ElseIf editCode.Trim.Length > 0 Then

                ' The "NS" edit may update header fields, then deletes all detail rows under the
                ' header and re-inserts the list, including any nested separated components.
                If Category = "NS" Then

                    ' The header is changed only when ProcessBy is non-blank and ProcessDate is
                    ' not the default Date; otherwise the stored process values stay as they are.
                    If _BloodBankComponentSeperationHEADERDto.ProcessBy.Trim <> "" And _BloodBankComponentSeperationHEADERDto.ProcessDate <> Nothing Then
                        Command.Parameters.Clear()
                        sqlstr = "update BloodComponentStockHeader set BCSH_ProcessBy=?, "
                        AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.ProcessBy.Trim)
                        sqlstr = sqlstr & "BCSH_ProcessDate=to_date('" & _BloodBankComponentSeperationHEADERDto.ProcessDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss') where "
                        sqlstr = sqlstr & "BCSH_ProcessCode=? and MH_CODE=?"
                        AddSqlTextParameter(Command, editCode.ToString)
                        AddSqlTextParameter(Command, MHCODE)
                        Command.CommandText = sqlstr
                        Command.ExecuteNonQuery()
                        sqlstr = ""
                    End If

                    Dim fetchid As String

                    ' With a master bag, editCode arrives as the master's header code. The header
                    ' of the rows split from it is found through BCSC_HEADERCODEMAST and replaces
                    ' editCode for the rest of this path, while the header update above has
                    ' already used the original value. ExecuteScalar takes the first matching
                    ' row's value.
                    If AddMasterID = True Then
                        Command.Parameters.Clear()
                        sqlstr = "select BCSD_HEADERCODE from BloodComponentStockDetail where BCSC_HEADERCODEMAST=? and MH_CODE=?"
                        AddSqlTextParameter(Command, editCode.ToString)
                        AddSqlTextParameter(Command, MHCODE)
                        Command.CommandText = sqlstr
                        fetchid = CType(Command.ExecuteScalar, String)
                        editCode = Trim(fetchid)
                        Command.Parameters.Clear()
                        ' In either branch the delete is only prepared here; it runs once, after
                        ' End If.
                        sqlstr = "Delete BloodComponentStockDetail where BCSD_HeaderCode=? and MH_CODE=?"
                        AddSqlTextParameter(Command, editCode.ToString)
                        AddSqlTextParameter(Command, MHCODE)

                    Else

                        Command.Parameters.Clear()
                        sqlstr = "Delete BloodComponentStockDetail where BCSD_HeaderCode=? and MH_CODE=?"
                        AddSqlTextParameter(Command, editCode.ToString)
                        AddSqlTextParameter(Command, MHCODE)
                    End If

                    ' Every existing detail row under the header is removed before the list is
                    ' re-inserted, so rows missing from ComponentList are gone after commit.
                    Command.CommandText = sqlstr
                    Command.ExecuteNonQuery()
                    sqlstr = ""

                    For Each univItem As BloodBankComponentSeperationDETAILDto In _BloodBankComponentSeperationHEADERDto.ComponentList
                        Command.Parameters.Clear()
                        ' Unlike the new-record insert, the header code is bound as a parameter
                        ' and BCSD_ISSUEDSTATUS is set for each item.
                        sqlstr = "insert into BloodComponentStockDetail(BCSD_HeaderCode,BCSD_SortOrder,BCSD_Component,BCSD_Type,BCSD_BagNo,BCSD_FinalBagNo,BCSD_BloodVolume,"
                        sqlstr = sqlstr & " BCSD_BloodPer,BCSH_ExpiryDate,BCSD_ExpiryPeriodDays,BCSD_Remarks, BCSD_RackID, MH_CODE, BCSH_BG_CODE,BCSD_SEGMENTNO,BCSD_BLEEDDATE,"
                        sqlstr = sqlstr & " BCSC_HEADERCODEMAST, BCSC_FINALBAGNOMAST,BCSD_ISSUEDSTATUS) values("

                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, editCode.ToString)
                        sqlstr = sqlstr & univItem.SortOrder & ", "
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.Component)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.Type)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.BagNo)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.FinalBagNo)
                        sqlstr = sqlstr & univItem.BloodVolume & ", "
                        sqlstr = sqlstr & univItem.BloodPer & ", "
                        sqlstr = sqlstr & "to_date('" & univItem.ExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                        sqlstr = sqlstr & univItem.ExpiryPeriodDays & ", "
                        sqlstr = sqlstr & "?, " 'univItem.Remarks
                        Dim Param3 As New OleDbParameter("", OleDbType.LongVarChar)
                        Param3.Value = univItem.Remarks
                        Command.Parameters.Add(Param3)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, univItem.Rack)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, MHCODE)
                        If AddMasterID Then
                            sqlstr = sqlstr & "?, "
                            AddSqlTextParameter(Command, univItem.BloodGroup)
                        Else
                            sqlstr = sqlstr & "?, "
                            AddSqlTextParameter(Command, BleedGroup)
                        End If
                        sqlstr = sqlstr & "?,TO_DATE('" & univItem.BleededDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                        AddSqlTextParameter(Command, univItem.SegmentNo)
                        sqlstr = sqlstr & "?, "
                        AddSqlTextParameter(Command, MasterID)
                        sqlstr = sqlstr & "?,"
                        AddSqlTextParameter(Command, MasterBag)

                        ' An item that carries its own separated list is stored with status 'F'
                        ' and its sub-items follow as extra rows; otherwise the status is 'N'.
                        ' Both are literals, so no parameter follows MasterBag.
                        If univItem.SeperatedComponentList IsNot Nothing AndAlso univItem.SeperatedComponentList.Count > 0 Then
                            sqlstr = sqlstr & "'F')"
                        Else
                            sqlstr = sqlstr & "'N')"
                        End If

                        Command.CommandText = sqlstr
                        Command.ExecuteNonQuery()

                        If univItem.SeperatedComponentList IsNot Nothing AndAlso univItem.SeperatedComponentList.Count > 0 Then
                            ' Sub-items go under the same header code and master values as their
                            ' parent, without setting BCSD_ISSUEDSTATUS. Only one level is
                            ' written: a sub-item's own SeperatedComponentList is not read.
                            For Each subItem As BloodBankComponentSeperationDETAILDto In univItem.SeperatedComponentList
                                Command.Parameters.Clear()
                                sqlstr = "insert into BloodComponentStockDetail(BCSD_HeaderCode,BCSD_SortOrder,BCSD_Component,BCSD_Type,BCSD_BagNo,BCSD_FinalBagNo,BCSD_BloodVolume,BCSD_BloodPer,BCSH_ExpiryDate,BCSD_ExpiryPeriodDays,BCSD_Remarks, BCSD_RackID, MH_CODE, BCSH_BG_CODE,BCSD_SEGMENTNO,BCSD_BLEEDDATE, BCSC_HEADERCODEMAST, BCSC_FINALBAGNOMAST) values("
                                sqlstr = sqlstr & "?, "
                                AddSqlTextParameter(Command, editCode.ToString)
                                sqlstr = sqlstr & subItem.SortOrder & ", "
                                sqlstr = sqlstr & "?, "
                                AddSqlTextParameter(Command, subItem.Component)
                                sqlstr = sqlstr & "?, "
                                AddSqlTextParameter(Command, subItem.Type)
                                sqlstr = sqlstr & "?, "
                                AddSqlTextParameter(Command, subItem.BagNo)
                                sqlstr = sqlstr & "?, "
                                AddSqlTextParameter(Command, subItem.FinalBagNo)
                                sqlstr = sqlstr & subItem.BloodVolume & ", "
                                sqlstr = sqlstr & subItem.BloodPer & ", "
                                sqlstr = sqlstr & "to_date('" & subItem.ExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                                sqlstr = sqlstr & subItem.ExpiryPeriodDays & ", "
                                sqlstr = sqlstr & "?, " 'subItem.Remarks
                                ' Param3 is replaced with a new parameter because the parent row's
                                ' parameters were cleared at the top of this loop pass.
                                Param3 = New OleDbParameter("", OleDbType.LongVarChar)
                                Param3.Value = subItem.Remarks
                                Command.Parameters.Add(Param3)
                                sqlstr = sqlstr & "?, "
                                AddSqlTextParameter(Command, subItem.Rack)
                                sqlstr = sqlstr & "?, "
                                AddSqlTextParameter(Command, MHCODE)
                                If AddMasterID Then
                                    sqlstr = sqlstr & "?, "
                                    AddSqlTextParameter(Command, subItem.BloodGroup)
                                Else
                                    sqlstr = sqlstr & "?, "
                                    AddSqlTextParameter(Command, BleedGroup)
                                End If
                                ' The final markers bind SegmentNo, MasterID and MasterBag, one
                                ' fewer trailing value than the parent insert, which also writes
                                ' the status.
                                sqlstr = sqlstr & "?,TO_DATE('" & subItem.BleededDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), ?, ?)"
                                AddSqlTextParameter(Command, subItem.SegmentNo)
                                AddSqlTextParameter(Command, MasterID)
                                AddSqlTextParameter(Command, MasterBag)

                                Command.CommandText = sqlstr
                                Command.ExecuteNonQuery()

                            Next
                        End If

                    Next

                    ' The closing rule is the same as in the new-record path, but the bleeding
                    ' record is pointed at editCode through a parameter. In this branch editCode
                    ' keeps its passed value, because the lookup replaces it only when AddMasterID
                    ' is True.
                    If AddMasterID = False Then
                        Command.Parameters.Clear()
                        sqlstr = "update BloodBankBleedingDetails "
                        sqlstr = sqlstr & "set BBBD_ComponentEntryID=? where BBBD_BLEEDEDCODE=? and MH_CODE=?"
                        AddSqlTextParameter(Command, editCode.ToString)
                        AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.BleedCode.Trim)
                        AddSqlTextParameter(Command, MHCODE)
                        Command.CommandText = sqlstr
                        Command.ExecuteNonQuery()
                        sqlstr = ""
                    ElseIf SeperationFinished = True AndAlso Len(MasterID) > 0 AndAlso Len(MasterBag) > 0 Then
                        Command.Parameters.Clear()
                        sqlstr = "update BloodComponentStockDetail set BCSD_ISSUEDSTATUS='F', BCSD_Remarks='Completely seperated as components' where BCSD_HeaderCode=? and BCSD_FINALBAGNO=? and MH_CODE=?"
                        AddSqlTextParameter(Command, MasterID)
                        AddSqlTextParameter(Command, MasterBag)
                        AddSqlTextParameter(Command, MHCODE)
                        Command.CommandText = sqlstr
                        Command.ExecuteNonQuery()
                    ElseIf SeperationFinished = False AndAlso Len(MasterID) > 0 AndAlso Len(MasterBag) > 0 Then
                        Command.Parameters.Clear()
                        sqlstr = "update BloodComponentStockDetail set BCSD_ISSUEDSTATUS='M', BCSD_Remarks='Taken as master bag for seperation' where BCSD_HeaderCode=? and BCSD_FINALBAGNO=? and MH_CODE=?"
                        AddSqlTextParameter(Command, MasterID)
                        AddSqlTextParameter(Command, MasterBag)
                        AddSqlTextParameter(Command, MHCODE)
                        Command.CommandText = sqlstr
                        Command.ExecuteNonQuery()
                    Else
                        Throw New Exception("Invalid Master Bag Details For Seperation")
                    End If

                ElseIf Category = "BS" Or Category = "OS" Then

                    ' For "BS"/"OS" edits the header also refreshes category and supplier, again
                    ' only when ProcessBy is non-blank and a ProcessDate is set.
                    If _BloodBankComponentSeperationHEADERDto.ProcessBy.Trim <> "" And _BloodBankComponentSeperationHEADERDto.ProcessDate <> Nothing Then
                        Command.Parameters.Clear()
                        sqlstr = "update BloodComponentStockHeader set BCSH_ProcessBy=?, "
                        AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.ProcessBy.Trim)
                        sqlstr = sqlstr & "BCSH_ProcessDate=to_date('" & _BloodBankComponentSeperationHEADERDto.ProcessDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                        sqlstr = sqlstr & "BCSH_CATEGORY=?,"
                        AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.Category)
                        sqlstr = sqlstr & "BCSH_SUPPLIERID=? where "
                        AddSqlTextParameter(Command, _BloodBankComponentSeperationHEADERDto.Suppler)
                        sqlstr = sqlstr & "BCSH_ProcessCode=? and MH_CODE=? "
                        AddSqlTextParameter(Command, editCode.ToString)
                        AddSqlTextParameter(Command, MHCODE)
                        Command.CommandText = sqlstr
                        Command.ExecuteNonQuery()
                        sqlstr = ""
                    End If

                    sqlstr = ""

                    ' Unlike the "NS" edit, detail rows are changed one at a time from each item's
                    ' flags, checked in the order editmode, deletemode, savemode. An item with
                    ' several flags set gets only the first action, and one with none leaves its
                    ' row untouched.
                    For Each univItem As BloodBankComponentSeperationDETAILDto In _BloodBankComponentSeperationHEADERDto.ComponentList

                        ' Updates the row found by FinalBagNo_org. Component, bag numbers, segment
                        ' and group are not in the SET list, so they keep their stored values, and
                        ' Remarks here goes through AddSqlTextParameter rather than LongVarChar.
                        If univItem.editmode = "1" Then

                            Command.Parameters.Clear()
                            sqlstr = " UPDATE BloodComponentStockDetail "
                            sqlstr = sqlstr & "   SET BCSD_SortOrder = " & univItem.SortOrder & ","
                            sqlstr = sqlstr & "     BCSD_Type = ?,"
                            AddSqlTextParameter(Command, univItem.Type)
                            sqlstr = sqlstr & "   BCSD_BloodVolume = " & univItem.BloodVolume & ","
                            sqlstr = sqlstr & "       BCSD_BloodPer = " & univItem.BloodPer & ","
                            sqlstr = sqlstr & "       BCSH_ExpiryDate = to_date('" & univItem.ExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'),"
                            sqlstr = sqlstr & "       BCSD_ExpiryPeriodDays = " & univItem.ExpiryPeriodDays & ","
                            sqlstr = sqlstr & "       BCSD_Remarks = ?,"
                            AddSqlTextParameter(Command, univItem.Remarks)
                            sqlstr = sqlstr & "   BCSD_RackID = ?,"
                            AddSqlTextParameter(Command, univItem.Rack)
                            sqlstr = sqlstr & "       BCSH_LOTNO = ?,"
                            AddSqlTextParameter(Command, univItem.LotNo)
                            sqlstr = sqlstr & "       BCSD_BLEEDDATE =  TO_DATE('" & univItem.BleededDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                            sqlstr = sqlstr & "       BCSH_OSOBScreening = ?"
                            AddSqlTextParameter(Command, univItem.OSOBScreening)
                            ' After the five SET markers, the WHERE markers bind MHCODE, then
                            ' editCode, then the item's original final bag number.
                            sqlstr = sqlstr & " WHERE    MH_CODE = ? and BCSD_HeaderCode=? and BCSD_FinalBagNo=?"
                            AddSqlTextParameter(Command, MHCODE)
                            AddSqlTextParameter(Command, editCode.ToString)
                            AddSqlTextParameter(Command, univItem.FinalBagNo_org)

                            Command.CommandText = sqlstr
                            Command.ExecuteNonQuery()

                        ElseIf univItem.deletemode = "1" Then

                            ' Deletes only the row whose final bag number matches the item's
                            ' original one under this header.
                            Command.Parameters.Clear()
                            sqlstr = ""
                            sqlstr = "Delete BloodComponentStockDetail where BCSD_HeaderCode=? and MH_CODE=? and  BCSD_FinalBagNo=?"
                            AddSqlTextParameter(Command, editCode.ToString)
                            AddSqlTextParameter(Command, MHCODE)
                            AddSqlTextParameter(Command, univItem.FinalBagNo_org)

                            Command.CommandText = sqlstr
                            Command.ExecuteNonQuery()

                        ElseIf univItem.savemode = "1" Then

                            ' Adds a new row to an existing header with the same columns and
                            ' marker order as the "BS"/"OS" new-record insert, except that the
                            ' header code is a marker and Remarks is plain text.
                            Command.Parameters.Clear()
                            sqlstr = "insert into BloodComponentStockDetail(BCSD_HeaderCode,BCSD_SortOrder,BCSD_Component,BCSD_Type,BCSD_BagNo,BCSD_FinalBagNo,BCSD_BloodVolume,BCSD_BloodPer,BCSH_ExpiryDate,BCSD_ExpiryPeriodDays,BCSD_Remarks, BCSD_RackID, BCSD_SEGMENTNO, BCSH_LOTNO, BCSH_BG_CODE, MH_CODE, BCSH_OSOBScreening,BCSD_BLEEDDATE) values("

                            sqlstr = sqlstr & "?, "
                            AddSqlTextParameter(Command, editCode.ToString)
                            sqlstr = sqlstr & univItem.SortOrder & ", "
                            sqlstr = sqlstr & "?, "
                            AddSqlTextParameter(Command, univItem.Component)
                            sqlstr = sqlstr & "?, "
                            AddSqlTextParameter(Command, univItem.Type)
                            sqlstr = sqlstr & "?, "
                            AddSqlTextParameter(Command, univItem.BagNo)
                            sqlstr = sqlstr & "?, "
                            AddSqlTextParameter(Command, univItem.FinalBagNo)
                            sqlstr = sqlstr & univItem.BloodVolume & ", "
                            sqlstr = sqlstr & univItem.BloodPer & ", "
                            sqlstr = sqlstr & "to_date('" & univItem.ExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                            sqlstr = sqlstr & univItem.ExpiryPeriodDays & ", "
                            sqlstr = sqlstr & "?, "
                            AddSqlTextParameter(Command, univItem.Remarks)
                            sqlstr = sqlstr & "?, "
                            AddSqlTextParameter(Command, univItem.Rack)
                            sqlstr = sqlstr & "?, "
                            AddSqlTextParameter(Command, univItem.SegmentNo)
                            sqlstr = sqlstr & "?, "
                            AddSqlTextParameter(Command, univItem.LotNo)
                            sqlstr = sqlstr & "?, "
                            AddSqlTextParameter(Command, univItem.BloodGroup)
                            sqlstr = sqlstr & "?, "
                            AddSqlTextParameter(Command, MHCODE)
                            sqlstr = sqlstr & "?,TO_DATE('" & univItem.BleededDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'))"
                            AddSqlTextParameter(Command, univItem.OSOBScreening)

                            Command.CommandText = sqlstr
                            Command.ExecuteNonQuery()
                        End If
                    Next

                End If

            End If
            ' Commit happens only after every branch finishes; any exception before this point
            ' reaches Catch with nothing saved.
            transaction.Commit()
            Connection.Close()
            returnValue = True
        Catch ex As Exception

            ' The log entry includes the current request URL, so this path runs inside a web
            ' request; logging comes before Rollback.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            transaction.Rollback()
            ' ORA-00001 is Oracle's unique-constraint error. The constraint name inside the
            ' message selects the handling, and CompareMethod.Text makes InStr match it regardless
            ' of case.
            If InStr(UCase(ex.Message), "ORA-00001", CompareMethod.Text) > 0 Then

                ' A header-key clash is retried by calling this method again with a blank
                ' editCode, so the retry always runs as a new record with a freshly read
                ' max-plus-one code, on its own connection and transaction. The retry overwrites
                ' the DTO's ProcessCode, and its result is returned unchanged after Finally
                ' disposes this call's objects.
                If InStr(UCase(ex.Message), "BcomponentSH_pk", CompareMethod.Text) > 0 Then
                    appset.SaveTextToFile("Blood Bank DAL - BloodComponentsSeperated Save Error : Tried to resolve with incrementing Doc#", Nothing, "", "")
                    returnValue = InsertBloodComponentsSeperated(_BloodBankComponentSeperationHEADERDto, "", Category, AddMasterID, MasterID, MasterBag, SeperationFinished, MHCODE)
                    Return returnValue
                End If

                ' A detail-key clash is reported as a message string instead of False, so the
                ' caller can show it to the user.
                If InStr(UCase(ex.Message), "BCOMPONENTSD_PK", CompareMethod.Text) > 0 Then
                    returnValue = "BagNo Already Exists Please Enter New Bag Number."
                    Return returnValue
                End If

            End If
            ' Every other failure, including the master-bag exception thrown above, ends as False
            ' after rollback.
            returnValue = False

        Finally
            ' Runs on every exit, including the early returns in Catch; on success the connection
            ' was already closed before it is disposed.
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return returnValue

    End Function

#End Region

#End Region

    ''' <summary>
    ''' Binds one unnamed text parameter. OleDb matches "?" markers by position, so call order is
    ''' what counts. A Nothing value is sent as an empty string, so each call adds exactly one
    ''' parameter.
    ''' </summary>
    Private Shared Sub AddSqlTextParameter(ByVal cmd As OleDbCommand, ByVal value As String)
        cmd.Parameters.AddWithValue("", If(value, ""))
    End Sub

End Class
