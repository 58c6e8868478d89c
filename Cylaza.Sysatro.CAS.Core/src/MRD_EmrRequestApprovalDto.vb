''' <summary>
''' Pairs a patient number string with a Long serial inside a DTO-derived holder whose setters store
''' values unchanged.
''' </summary>
Public Class MRD_EmrRequestApprovalDto
    Inherits DTO
#Region "Member Variables"
    Private _PatientNo As String
    ''' <summary>
    ''' An unfilled instance reports ErnSlno 0 and PatientNo Nothing.
    ''' </summary>
    Private _ErnSlno As Long
#End Region
#Region "Public Properties"
    Public Property PatientNo As String
        Get
            Return Me._PatientNo
        End Get
        Set(value As String)
            Me._PatientNo = value
        End Set
    End Property
    Public Property ErnSlno As Long
        Get
            Return Me._ErnSlno
        End Get
        Set(value As Long)
            Me._ErnSlno = value
        End Set
    End Property
#End Region
End Class
