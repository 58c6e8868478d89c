''' <summary>
''' Describes one component bag in a separation run, tied to its header through HeaderCode. The
''' class nests itself through SeperatedComponentList, so rows form a tree, and RootComponentCode
''' can carry a code for the top of that tree. That list starts as Nothing, while editmode,
''' deletemode, savemode and RootComponentCode start as empty strings rather than Nothing.
''' ExpiryDate and ExpiryPeriodDays are stored independently, and nothing here keeps them
''' consistent.
''' </summary>
Public NotInheritable Class BloodBankComponentSeperationDETAILDto
    'header
    Public Property HeaderCode() As String
    Public Property SortOrder() As Integer
    Public Property Component() As String

    Public Property Type() As String
    Public Property BagNo() As String
    Public Property FinalBagNo() As String
    Public Property FinalBagNo_org() As String
    Public Property BloodVolume() As Double


    Public Property BloodPer() As Double
    Public Property ExpiryDate() As DateTime
    Public Property ExpiryPeriodDays() As Integer
    Public Property Remarks() As String
    Public Property Rack() As String
    Public Property SegmentNo() As String
    Public Property LotNo() As String
        Public Property BloodGroup() As String
        Public Property OSOBScreening() As String
        Public Property BleededDate() As DateTime
        Public property editmode() as String = ""
        Public Property deletemode() As String = ""
        Public Property savemode() As String = ""
        Public Property RootComponentCode() As String = ""
        Public Property SeperatedComponentList() As List(Of BloodBankComponentSeperationDETAILDto)

End Class
