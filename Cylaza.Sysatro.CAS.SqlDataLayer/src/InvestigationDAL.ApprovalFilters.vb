' Private shared helpers sort InvestigationDto items into three approval groups: future requests
' pending approval, edited items pending approval, and items needing no approval. Each group has a
' yes/no test plus functions that return the item's outlet code, its procedure name, or the item
' unchanged. Every helper takes one item and keeps no state.
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class InvestigationDAL

    Private Shared Function SelectInvestigation(ByVal invdtotemp As InvestigationDto) as InvestigationDto 
                          Return invdtotemp
End Function

Private Shared Function IsFutureApprovalPending(ByVal invdtotemp As InvestigationDto) as Boolean 
                          ' VB's And evaluates every operand, with no short-circuit. FutureReqDate
                          ' <> Nothing means the field differs from its type's default value. An
                          ' item with ApprovalRequired True and ItemEditted True fails this test
                          ' but may pass IsEditedApprovalPending.
                          Return invdtotemp.ApprovalRequired = True And invdtotemp.Removed = False And invdtotemp.ItemEditted = False And invdtotemp.FutureReqDate <> Nothing And invdtotemp.InvestType <> "5" And invdtotemp.InvestType <> "6"
End Function

Private Shared Function GetFutureApprovalOutletCode(ByVal invdtotemp As InvestigationDto) as String 
                          Return invdtotemp.OutletCode
End Function

Private Shared Function GetFutureApprovalProcedureName(ByVal invdtotemp As InvestigationDto) as String 
                          Return invdtotemp.ProcedureName
End Function

Private Shared Function SelectFutureApprovalInvestigation(ByVal invdtotemp As InvestigationDto) as InvestigationDto 
                          Return invdtotemp
End Function

Private Shared Function IsEditedApprovalPending(ByVal invdtotemp As InvestigationDto) as Boolean 
                          ' Differs from the future-pending test only by requiring ItemEditted
                          ' True and skipping the FutureReqDate check, so no item can match both
                          ' tests.
                          Return invdtotemp.ApprovalRequired = True And invdtotemp.Removed = False And invdtotemp.ItemEditted = True And invdtotemp.InvestType <> "5" And invdtotemp.InvestType <> "6"
End Function

Private Shared Function GetEditedApprovalOutletCode(ByVal invdtotemp As InvestigationDto) as String 
                          Return invdtotemp.OutletCode
End Function

Private Shared Function GetEditedApprovalProcedureName(ByVal invdtotemp As InvestigationDto) as String 
                          Return invdtotemp.ProcedureName
End Function

Private Shared Function SelectEditedApprovalInvestigation(ByVal invdtotemp As InvestigationDto) as InvestigationDto 
                          Return invdtotemp
End Function

Private Shared Function IsWithoutApproval(ByVal invdtotemp As InvestigationDto) as Boolean 
                          ' InvestType, ItemEditted and FutureReqDate are not checked here, so a
                          ' type "5" item that needs no approval still matches.
                          Return invdtotemp.ApprovalRequired = False And invdtotemp.Removed = False
End Function

Private Shared Function GetWithoutApprovalOutletCode(ByVal invdtotemp As InvestigationDto) as String 
                          Return invdtotemp.OutletCode
End Function

Private Shared Function GetWithoutApprovalProcedureName(ByVal invdtotemp As InvestigationDto) as String 
                          Return invdtotemp.ProcedureName
End Function

Private Shared Function SelectWithoutApprovalInvestigation(ByVal invdtotemp As InvestigationDto) as InvestigationDto 
                          Return invdtotemp
End Function

End Class
