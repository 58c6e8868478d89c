' Business layer for damage entries at an outlet: serial numbers, history, entry details,
' cancellation and insertion, each passed to a new DamageDAL. Insertion is the only method with
' logic of its own. It uses GeneralStoreBLL to read each damaged item's batch row and outlet
' medicine record, sets those values on the item, and checks that stock on hand covers the damaged
' quantity. The DAL insert is called only when every item passes; otherwise nothing is written and
' False is returned.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data
Imports System.Data.SqlClient
Public Class DamageBLL
    ''' <summary>
    ''' Passes the outlet code to DamageDAL and returns its serial number string unchanged.
    ''' </summary>
    Public Function GetDamageSlno(ByVal outletCode As String) As String
        Dim oDamage As DamageDAL
        oDamage = New DamageDAL()
        Return oDamage.GetDamageSlno(outletCode)
    End Function

    ''' <summary>
    ''' Returns True only when every item validates and the DAL insert reports success. On any
    ''' exception the error is logged and False is returned, because bResult is never assigned on
    ''' that path and a Boolean starts as False.
    ''' </summary>
    Public Function InsertDamageEntryForOutLet(_damageDto As DamageDto, Optional DamageReqSlNo As String = "") As Boolean
        Dim _DamageDAL As New DamageDAL

        Dim dtBatchDetails As DataTable
        Dim dtMedByOutletCode As DataTable

        Dim _GereralStoreBLL As New GeneralStoreBLL
        dtBatchDetails = New DataTable()
        dtMedByOutletCode = New DataTable()

        Dim bIsInserted As Boolean = True
        Dim bResult As Boolean
        Try
            For Each objDamageItem As DamageItemDto In _damageDto.DamageItem
                ' Looks up the batch by item code, outlet and batch number; only the first
                ' returned row is used below.
                dtBatchDetails = _GereralStoreBLL.GetBatchDetailsForMedicine(objDamageItem.IT_CODE, _damageDto.OU_CODE,
                                                                             objDamageItem.ITC_BATCHNO, "")
                If (dtBatchDetails.Rows.Count > 0) Then
                    ' The damage date is today's date with no time part.
                    objDamageItem.DMD_DATE = Date.Now.Date

                    ' Each column is set on the item only when it is not DBNull, so a null column
                    ' leaves the item's existing value in place.
                    If Not (IsDBNull(dtBatchDetails(0).Item("ITC_DOCNO"))) Then
                        objDamageItem.ITC_DOCNO = dtBatchDetails(0).Item("ITC_DOCNO")
                    End If
                    If Not (IsDBNull(dtBatchDetails(0).Item("ITD_DOCDT"))) Then
                        objDamageItem.ITD_DOCDT = dtBatchDetails(0).Item("ITD_DOCDT")
                    End If
                    If Not (IsDBNull(dtBatchDetails(0).Item("ITC_DOCTYPE"))) Then
                        objDamageItem.ITC_DOCTYPE = dtBatchDetails(0).Item("ITC_DOCTYPE")
                    End If
                    If Not (IsDBNull(dtBatchDetails(0).Item("ITN_PRATE"))) Then
                        objDamageItem.ITN_PRATE = dtBatchDetails(0).Item("ITN_PRATE")
                    End If
                    If Not (IsDBNull(dtBatchDetails(0).Item("ITC_PURTYPE"))) Then
                        objDamageItem.ITC_PURTYPE = dtBatchDetails(0).Item("ITC_PURTYPE")
                    End If
                    If Not (IsDBNull(dtBatchDetails(0).Item("ITN_MRP"))) Then
                        objDamageItem.ITN_MRP = dtBatchDetails(0).Item("ITN_MRP")
                    End If
                    'Actual MRP

                    If Not (IsDBNull(dtBatchDetails(0).Item("ITN_ORIGINALMRP"))) Then
                        objDamageItem.ITN_ACTMRP = dtBatchDetails(0).Item("ITN_ORIGINALMRP")
                    End If

                    If Not (IsDBNull(dtBatchDetails(0).Item("ITC_MRPTYPE"))) Then
                        objDamageItem.ITC_MRPTYPE = dtBatchDetails(0).Item("ITC_MRPTYPE")
                    End If
                    If Not (IsDBNull(dtBatchDetails(0).Item("ITN_STRIP"))) Then
                        objDamageItem.ITN_STRIP = dtBatchDetails(0).Item("ITN_STRIP")
                    End If
                    If Not (IsDBNull(dtBatchDetails(0).Item("ITC_SLNO"))) Then
                        objDamageItem.ITC_SLNO = dtBatchDetails(0).Item("ITC_SLNO")
                    End If
                    If Not (IsDBNull(dtBatchDetails(0).Item("ITD_EXPDATE"))) Then
                        objDamageItem.ITD_EXPDATE = dtBatchDetails(0).Item("ITD_EXPDATE")
                    End If
                    If Not (IsDBNull(dtBatchDetails(0).Item("ITN_QTY"))) Then
                        objDamageItem.DAN_QOH = dtBatchDetails(0).Item("ITN_QTY")
                    End If
                    ' The cancel flag is set to N for every item that has a batch row, whatever
                    ' the row holds.
                    objDamageItem.DMC_CANCEL = "N"
                    If Not (IsDBNull(dtBatchDetails(0).Item("SU_CODE"))) Then
                        objDamageItem.SU_CODE = dtBatchDetails(0).Item("SU_CODE")
                    End If
                    If Not (IsDBNull(dtBatchDetails(0).Item("ITN_PACK"))) Then
                        objDamageItem.ITN_PACK = dtBatchDetails(0).Item("ITN_PACK")
                    End If
                    If Not (IsDBNull(dtBatchDetails(0).Item("TX_CODE"))) Then
                        objDamageItem.TX_CODE = dtBatchDetails(0).Item("TX_CODE")
                    End If
                    If Not (IsDBNull(dtBatchDetails(0).Item("TXN_SALPER"))) Then
                        objDamageItem.TXN_SALPER = dtBatchDetails(0).Item("TXN_SALPER")
                    End If

                    ' Quantities are compared as numbers through Val. With QOH "5" and quantity
                    ' "8", 5 < 8 rejects the item; QOH "0" is rejected by the second test even for
                    ' quantity "0". One rejection ends the loop and blocks the insert for all
                    ' items.
                    If ((Val(objDamageItem.DAN_QOH.Trim) < Val(objDamageItem.DAN_QTY.Trim)) Or (Val(objDamageItem.DAN_QOH) <= 0)) Then
                        bIsInserted = False
                        Exit For
                    End If
                Else
                    ' With no batch row for this item, the whole entry is rejected.
                    bIsInserted = False
                    Exit For

                End If
                ' Reads the item's outlet medicine record with InStock set to True, then sets its
                ' stockable and batch-required flags on the item.
                dtMedByOutletCode = _GereralStoreBLL.GetMedicineListForOutlet(_damageDto.OU_CODE, "", True, objDamageItem.IT_CODE)
                If (dtMedByOutletCode.Rows.Count > 0) Then
                    If Not (IsDBNull(dtMedByOutletCode(0).Item("MCC_STOCKABLE"))) Then
                        objDamageItem.MCC_STOCKABLE = dtMedByOutletCode(0).Item("MCC_STOCKABLE")
                    End If
                    If Not (IsDBNull(dtMedByOutletCode(0).Item("MCC_BATCHRQD"))) Then
                        objDamageItem.MCC_BATCHRQD = dtMedByOutletCode(0).Item("MCC_BATCHRQD")
                    End If

                Else
                    ' A missing outlet medicine record also rejects the whole entry.
                    bIsInserted = False
                    Exit For
                End If
            Next

            If (bIsInserted = True) Then

                ' A non-blank request serial number selects the DAL overload that receives it; a
                ' blank one uses the overload without it.
                If Not (IsNothing(DamageReqSlNo.Trim) = True) And (DamageReqSlNo.Trim.Length > 0) Then
                    bResult = _DamageDAL.InsertDamageEntryForOutLet(_damageDto, DamageReqSlNo)
                Else
                    bResult = _DamageDAL.InsertDamageEntryForOutLet(_damageDto)
                End If

            Else
                bResult = False
            End If
        Catch ex As Exception
            ' Writes the method name, message and source to the application's text log; the
            ' exception is not rethrown.
            Dim oAppLog As New AppSettings
            oAppLog.SaveTextToFile("IndentBLL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source)
        End Try

        Return bResult
    End Function


    ''' <summary>
    ''' These last methods each create a new DamageDAL and return its result unchanged, with no
    ''' checks of their own.
    ''' </summary>
    Public Function GetDamageHistoryList(_damageDto As DamageDto) As DataTable
        Dim _DamageDAL As New DamageDAL()
        Return _DamageDAL.GetDamageHistoryList(_damageDto)
    End Function

    Public Function GetDamageEntryDetails(_damageDto As DamageDto) As DataTable
        Dim _DamageDAL As New DamageDAL()
        Return _DamageDAL.GetDamageEntryDetails(_damageDto)
    End Function
    Public Function CancelDamageEntry(_damageDto As DamageDto) As Boolean
        Dim _DamageDAL As New DamageDAL()
        Return _DamageDAL.CancelDamageEntry(_damageDto)
    End Function
End Class
