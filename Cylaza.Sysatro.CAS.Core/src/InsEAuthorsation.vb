''' <summary>
''' The three flags are independent strings that start as Nothing. No allowed values are checked and
''' nothing stops more than one from being set, so the meaning of each value lies with the callers.
''' </summary>
Public NotInheritable Class InsEAuthorsation
    Dim _ClinicFlag As String
    ''' <summary>
    ''' Clinic flag 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ClinicFlag() As String
        Get
            Return _ClinicFlag
        End Get
        Set(ByVal value As String)
            _ClinicFlag = value
        End Set
    End Property


    Dim _InsuranceFlag As String
    ''' <summary>
    ''' Insurance flag
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property InsuranceFlag() As String
        Get
            Return _InsuranceFlag
        End Get
        Set(ByVal value As String)
            _InsuranceFlag = value
        End Set
    End Property

    Dim _TPAFlag As String
    ''' <summary>
    ''' TPA flag
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TPAFlag() As String
        Get
            Return _TPAFlag
        End Get
        Set(ByVal value As String)
            _TPAFlag = value
        End Set
    End Property
End Class
