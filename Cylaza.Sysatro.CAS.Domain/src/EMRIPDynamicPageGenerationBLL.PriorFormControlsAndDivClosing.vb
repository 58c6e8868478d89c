' Flattens stored form controls into a target table and works out where generated divs close.
' Controls link to their parent through EDN_PARENTSLNO matching EDN_SLNO.
' GetPriorFormControlsAsDatatable copies one root control into the target, then uses
' GetChildOfPriorFormControl to copy that control's whole subtree, depth first. GetDivClosing
' pairs each NEWDIV or JUMPCHECKBOX control with the deepest last descendant that
' getLastElementForCLosing finds. GetSavedDataForControl reads the ICC_DATA value saved for one
' control.
Partial Public Class EMRIPDynamicPageGenerationBLL
    ''' <summary>
    ''' _dt must be passed in and have the 13 copied columns, because NewRow fails when it is left
    ''' as Nothing. Each matched root row goes in first, then all its descendants, all after the
    ''' rows _dt already held.
    ''' </summary>
    Private Function GetPriorFormControlsAsDatatable(ByVal _PriorEdnSlno As String, ByVal _Priordt As DataTable, Optional ByVal _dt As DataTable = Nothing) As DataTable
        Dim newdt As DataTable
        Dim _Priorrow() As DataRow = _Priordt.Select("EDN_SLNO='" + _PriorEdnSlno + "'")
        If (_Priorrow.Length > 0) Then
            For Each row As DataRow In _Priorrow
                Dim drNew As DataRow
                drNew = _dt.NewRow()
                drNew("EDN_SLNO") = row("EDN_SLNO")
                drNew("EDC_DESC") = row("EDC_DESC")
                drNew("EDN_TYPE") = row("EDN_TYPE")
                drNew("EDN_ORDER") = row("EDN_ORDER")
                drNew("EDC_REPKEY") = row("EDC_REPKEY")
                drNew("EDN_PARENTSLNO") = row("EDN_PARENTSLNO")
                drNew("EDC_CONTROLTYPE") = row("EDC_CONTROLTYPE")
                drNew("EDC_CONTROLDATA") = row("EDC_CONTROLDATA")
                drNew("EMC_TYPE") = row("EMC_TYPE")
                drNew("EDN_TEMPLATESLNO") = row("EDN_TEMPLATESLNO")
                drNew("EDC_CONTROLSTYLE") = row("EDC_CONTROLSTYLE")
                drNew("EDC_CONTROLSCRIPT") = row("EDC_CONTROLSCRIPT")
                drNew("EDN_PARENTFORM") = row("EDN_PARENTFORM")
                _dt.Rows.Add(drNew)

                ' Copy followed by Clear leaves an empty table with _dt's columns, so the
                ' descendants are collected apart from the rows already in _dt and then appended
                ' to it.
                newdt = _dt.Copy()
                newdt.Clear()
                newdt = GetChildOfPriorFormControl(row("EDN_SLNO"), _Priordt, newdt)
                For Each Newrow As DataRow In newdt.Rows
                    Dim drNewRow As DataRow
                    drNewRow = _dt.NewRow()
                    drNewRow("EDN_SLNO") = Newrow("EDN_SLNO")
                    drNewRow("EDC_DESC") = Newrow("EDC_DESC")
                    drNewRow("EDN_TYPE") = Newrow("EDN_TYPE")
                    drNewRow("EDN_ORDER") = Newrow("EDN_ORDER")
                    drNewRow("EDC_REPKEY") = Newrow("EDC_REPKEY")
                    drNewRow("EDN_PARENTSLNO") = Newrow("EDN_PARENTSLNO")
                    drNewRow("EDC_CONTROLTYPE") = Newrow("EDC_CONTROLTYPE")
                    drNewRow("EDC_CONTROLDATA") = Newrow("EDC_CONTROLDATA")
                    drNewRow("EMC_TYPE") = Newrow("EMC_TYPE")
                    drNewRow("EDN_TEMPLATESLNO") = Newrow("EDN_TEMPLATESLNO")
                    drNewRow("EDC_CONTROLSTYLE") = Newrow("EDC_CONTROLSTYLE")
                    drNewRow("EDC_CONTROLSCRIPT") = Newrow("EDC_CONTROLSCRIPT")
                    drNewRow("EDN_PARENTFORM") = Newrow("EDN_PARENTFORM")
                    _dt.Rows.Add(drNewRow)

                Next
            Next

        End If
        Return _dt
    End Function
    ''' <summary>
    ''' Adds each child, then recurses on that child's EDN_SLNO before moving to the next sibling,
    ''' which gives depth-first preorder. For example, parent 10 with children 11 and 12, where 11
    ''' has child 13, yields 11, 13, 12. Rows build up in the _dt passed in, and that same table is
    ''' returned.
    ''' </summary>
    Private Function GetChildOfPriorFormControl(ByVal _ParentEdnSlno As String, ByVal _Priordt As DataTable, Optional ByVal _dt As DataTable = Nothing) As DataTable
        Dim _Priorrow() As DataRow = _Priordt.Select("EDN_PARENTSLNO='" + _ParentEdnSlno + "'")
        If (_Priorrow.Length > 0) Then
            For Each row As DataRow In _Priorrow
                Dim drNew As DataRow
                drNew = _dt.NewRow()
                drNew("EDN_SLNO") = row("EDN_SLNO")
                drNew("EDC_DESC") = row("EDC_DESC")
                drNew("EDN_TYPE") = row("EDN_TYPE")
                drNew("EDN_ORDER") = row("EDN_ORDER")
                drNew("EDC_REPKEY") = row("EDC_REPKEY")
                drNew("EDN_PARENTSLNO") = row("EDN_PARENTSLNO")
                drNew("EDC_CONTROLTYPE") = row("EDC_CONTROLTYPE")
                drNew("EDC_CONTROLDATA") = row("EDC_CONTROLDATA")
                drNew("EMC_TYPE") = row("EMC_TYPE")
                drNew("EDN_TEMPLATESLNO") = row("EDN_TEMPLATESLNO")
                drNew("EDC_CONTROLSTYLE") = row("EDC_CONTROLSTYLE")
                drNew("EDC_CONTROLSCRIPT") = row("EDC_CONTROLSCRIPT")
                drNew("EDN_PARENTFORM") = row("EDN_PARENTFORM")
                _dt.Rows.Add(drNew)
                _ParentEdnSlno = row("EDN_SLNO")
                _dt = GetChildOfPriorFormControl(_ParentEdnSlno, _Priordt, _dt)
            Next

        End If
        Return _dt
    End Function
    ''' <summary>
    ''' Returns "opener|closer," pairs joined together, so a NEWDIV 5 whose deepest last descendant
    ''' is 12 gives "5|12,". Returns an empty string for Nothing, or when no opener has children.
    ''' </summary>
    Private Function GetDivClosing(_dtData As DataTable) As String
        Dim strSlno As String = ""
        Dim strCloseSlno As String = ""
        Dim strCloseArrayAsString As String = ""

        If Not IsNothing(_dtData) Then
            For i = 0 To _dtData.Rows.Count - 1
                If Not IsDBNull(_dtData.Rows(i)("EDC_CONTROLTYPE")) AndAlso (_dtData.Rows(i)("EDC_CONTROLTYPE") = "NEWDIV" Or _dtData.Rows(i)("EDC_CONTROLTYPE") = "JUMPCHECKBOX") Then

                    strSlno = _dtData.Rows(i)("EDN_SLNO").ToString()
                    strCloseSlno = getLastElementForCLosing(_dtData, strSlno)
                    ' An opener with no children resolves to itself and adds no pair.
                    If strSlno.Trim() <> strCloseSlno.Trim() Then
                        strCloseArrayAsString = strCloseArrayAsString + strSlno.Trim() + "|" + strCloseSlno.Trim() + ","
                    End If
                End If
            Next
            Return strCloseArrayAsString
        Else
            Return strCloseArrayAsString
        End If

    End Function
    ''' <summary>
    ''' Follows the last child at each level, in the order Select returns rows, down to a control
    ''' with no children, and returns that control's EDN_SLNO. For example, 5 → 9 → 12 returns 12.
    ''' With no table, no child or a null EDN_SLNO, it returns CntrId unchanged.
    ''' </summary>
    Private Function getLastElementForCLosing(_dtData As DataTable, CntrId As String) As String
        If Not IsNothing(_dtData) Then
            ' CntrId goes into the filter without quotes, so it is compared as a number and must
            ' be a valid numeric literal.
            Dim row = _dtData.Select("EDN_PARENTSLNO=" + CntrId, "").LastOrDefault
            If Not IsNothing(row) Then
                If Not IsDBNull(row("EDN_SLNO")) Then
                    CntrId = row("EDN_SLNO")

                    If getLastElementForCLosing(_dtData, CntrId) <> "" Then
                        Return getLastElementForCLosing(_dtData, CntrId)
                    Else
                        Return CntrId

                    End If
                Else
                    Return CntrId
                End If
            Else
                Return CntrId
            End If
        Else
            Return CntrId
        End If
    End Function
    ''' <summary>
    ''' Returns ICC_DATA from the first row whose EDN_SLNO equals CntrId, which is again unquoted in
    ''' the filter. Returns an empty string when there is no table, no match, or a DBNull value.
    ''' </summary>
    Private Function GetSavedDataForControl(_dtData As DataTable, CntrId As String) As String
        If Not IsNothing(_dtData) Then
            Dim row = _dtData.Select("EDN_SLNO=" + CntrId, "").FirstOrDefault
            If Not IsNothing(row) Then
                If IsDBNull(row("ICC_DATA")) Then
                    Return ""
                Else
                    Return row("ICC_DATA")
                End If

            Else
                Return ""
            End If
        Else


            Return ""
        End If
    End Function

End Class
