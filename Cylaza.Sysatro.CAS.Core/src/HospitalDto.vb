''' <summary>
''' Plain property bags with no logic. HospitalDto and HospitalGroupDto derive from DTO and are
''' sealed; HouseKeepingDto stands alone and carries code strings plus two lists, whose entry
''' classes each wrap a single code. String and Date properties without an initializer stay Nothing
''' or the default date until a caller sets them.
''' </summary>
Public NotInheritable Class HospitalDto
    Inherits DTO


    Public Property HospitalCode() As String
    Public Property HospitalName() As String
    Public Property HospitalAlias() As String
    Public Property HospitalAddress1() As String
    Public Property HospitalAddress2() As String
    Public Property HospitalAddress3() As String
    Public Property HospitalAddress4() As String
    Public Property HospitalPhone() As String
    Public Property HospitalWeb() As String
    Public Property HospitalEmail() As String
    Public Property HospitalSenderID() As String
    Public Property HospitalPhSenderID() As String
    Public Property EditDate() As Date
    Public Property HospitalDecimal() As String
    Public Property flashmail() As String
    Public Property mailidpwd() As String
    Public Property Hopsital_mailid() As String
    Public Property mailserverip() As String
    Public Property smtpport() As String
    Public Property sslenable() As String
    Public Property DisableMultiLogin() As Boolean
    ''' <summary>
    ''' An Integer with no default, so it reads 0 when never assigned; this class fixes no unit for
    ''' the value.
    ''' </summary>
    Public Property UserLoginValidityIntervel() As Integer
    ''' <summary>
    ''' Starts as an empty string, unlike the other string properties in this class, which stay
    ''' Nothing until set, so reading it needs no null check.
    ''' </summary>
    Public Property DIETARYLINK_PASTRY() As String = ""
    Public Property CentralHospital() As Boolean
    Public Property CentralStore() As Boolean
    Public Property Hoc_Cinnumber() As String
    Public Property Hoc_Nonptdefault_Ptcode() As String
    Public Property Hoc_Hmsweblinkpath() As String
    Public Property Hoc_Autopackagebillapproval() As String
    Public Property Hoc_Listallphlabbills() As String
    Public Property Hoc_Printlonglogo() As String
    Public Property Hoc_Erxurl() As String
    Public Property Hoc_Pattype_Wise_Bill() As String
    Public Property Hoc_Genericvalidation() As String
    Public Property Hoc_Webemr() As String
    Public Property Hoc_Phrateupdate_All() As String
    Public Property Hon_Inventorydecimal() As String
    Public Property HOC_STRONGPWD() As String
    Public Property UserWiseOutlet() As String

End Class

Public NotInheritable Class HospitalGroupDto
    Inherits DTO


    ''' <summary>
    ''' Typed Long, while HospitalCode on HospitalDto is a String, so comparing the two codes needs
    ''' a conversion.
    ''' </summary>
    Public Property GroupCode() As Long
    Public Property GroupName() As String
    Public Property GroupAlias() As String
    Public Property GroupAddress1() As String
    Public Property GroupAddress2() As String
    Public Property GroupAddress3() As String
    Public Property GroupPhone() As String
    Public Property GroupEmail() As String
    Public Property GroupWebsite() As String

End Class

Public Class HouseKeepingDto

    Public Property cNsCode() As String
    Public Property cBuilCode() As String
    Public Property cFloorCode() As String
    Public Property usercode() As String
    ''' <summary>
    ''' There is no initializer, so this list and beds below are Nothing until a caller assigns
    ''' them; code that loops over either must check for Nothing first.
    ''' </summary>
    Public Property location() As List(Of LocationDto)

    Public Property beds() As List(Of BedsDto)

End Class
Public NotInheritable Class LocationDto

    Public Property hlcode() As Integer

End Class

Public NotInheritable Class BedsDto


    Public Property bdcode() As String


End Class
