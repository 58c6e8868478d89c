''' <summary>
''' Represents DTO object for application license
''' </summary>
Public NotInheritable Class AppLicenseDto
    Inherits DTO

    ''' <summary>
    ''' Gets or sets the license start date.
    ''' </summary>
    ''' <value>
    ''' The license start date.
    ''' </value>
    ''' <returns>
    ''' The license start date.
    ''' </returns>
    Public LicenseStartDate As Date

    ''' <summary>
    ''' Gets or sets the license end date.
    ''' </summary>
    ''' <value>
    ''' The license end date.
    ''' </value>
    ''' <returns>
    ''' The license end date.
    ''' </returns>
    Public LicenseEndDate As Date

    ''' <summary>
    ''' Gets or sets the registered company information.
    ''' </summary>
    ''' <value>
    ''' The registered company information.
    ''' </value>
    ''' <returns>
    ''' The registered company information.
    ''' </returns>
    Public CompanyInfo As String = ""

    ''' <summary>
    ''' Gets or sets the demo mode.
    ''' </summary>
    ''' <value>
    ''' If true the it is demo mose, else actual mode.
    ''' </value>
    ''' <returns>
    ''' Demo or Actual mode.
    ''' </returns>
    Public DemoMode As Boolean = False

    ''' <summary>
    ''' Gets or sets the registered modules.
    ''' </summary>
    ''' <value>
    ''' The registered modules.
    ''' </value>
    ''' <returns>
    ''' The registered modules.
    ''' </returns>
    Public Modules As String

    ''' <summary>
    ''' Gets or sets the license is valide.
    ''' </summary>
    ''' <value>
    ''' It is valid or not.
    ''' </value>
    ''' <returns>
    ''' The license valid. 
    ''' </returns>
    Public IsValid As Boolean
End Class
