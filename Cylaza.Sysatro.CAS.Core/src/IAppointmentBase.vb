''' <summary>
''' Must-inherit base whose two hospital-group methods throw NotImplementedException, so calling
''' them works only through a subclass that overrides them.
''' </summary>
Public MustInherit Class IAppointmentBase


    Public Overridable Function CreateHospitalGroup(ByVal objHG As HospitalGroupDto) As HospitalGroupDto
        Throw New NotImplementedException()
    End Function

    Public Overridable Function UpdateHospitalGroup(ByVal objHG As HospitalGroupDto) As HospitalGroupDto
        Throw New NotImplementedException()
    End Function

End Class
