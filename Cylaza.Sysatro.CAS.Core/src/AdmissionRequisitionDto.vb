''' <summary>
''' One admission request (VISITREQMAST) to be closed: its serial and the closing user.
''' </summary>
Public Class AdmissionRequisitionDto
    Public Property VRQ_SLNO As String = ""
    Public Property VRC_CLOSEDUSCODE As String = ""
End Class
