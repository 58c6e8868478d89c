''' <summary>
''' KIOSkRegistrationDTO
''' </summary>
Public Class KIOSkRegistrationDTO

#Region "Private Variables"
    ''' <summary>
    ''' Declared as Integer, so a new instance holds 0. The setter has no check, so a 0 that was
    ''' never set looks the same as a 0 that was assigned.
    ''' </summary>
    Private _PRNo As Integer
    Private _SalutationCode As String
    Private _PatientName As String
    ''' <summary>
    ''' DateTime is a value type, so an unset instance holds DateTime.MinValue rather than Nothing.
    ''' A reader cannot tell "not given" from that value without comparing against it.
    ''' </summary>
    Private _DOB As DateTime
    ''' <summary>
    ''' The three age parts are stored apart from _DOB. Nothing in this class derives them from the
    ''' date or checks them against it.
    ''' </summary>
    Private _YearAge As Integer
    Private _MonthAge As Integer
    Private _DayAge As Integer
    Private _MaritalStatus As String
    Private _Relative As String
    Private _Gender As String
    Private _Relation As String
    Private _DeptCode As String
    Private _DoctorCode As String
    Private _MobileNo As String
    Private _LocalPhoneNo As String
    Private _Email As String
    Private _Occupation As String
    Private _ReligionCode As String
    Private _PlaceofWork As String
    ''' <summary>
    ''' There are four LO address lines, while the PR group below has five. Code that maps one group
    ''' onto the other must handle the extra line.
    ''' </summary>
    Private _LOAddress1 As String
    Private _LOAddress2 As String
    Private _LOAddress3 As String
    Private _LOAddress4 As String
    Private _LORegion As String
    Private _LODistrict As String
    Private _LOState As String
    ''' <summary>
    ''' Kept as a string, so leading zeros and any non-digit characters pass through unchanged.
    ''' </summary>
    Private _LOPIN As String
    Private _PRAddress1 As String
    Private _PRAddress2 As String
    Private _PRAddress3 As String
    Private _PRAddress4 As String
    Private _PRAddress5 As String
    Private _PRRegion As String
    Private _PRDistrict As String
    Private _PRState As String
    Private _PRPIN As String
    ''' <summary>
    ''' Code and display value are separate fields, and nothing here keeps them consistent.
    ''' </summary>
    Private _NationalityCode As String
    Private _Nationality As String
    Private _ConcentApprovedBy As String
    ''' <summary>
    ''' A plain string with no length limit applied in this class.
    ''' </summary>
    Private _ImageData As String
    ''' <summary>
    ''' The string fields above start as Nothing, but the five from here on start as empty strings.
    ''' Reading one of these before any set returns "" instead of Nothing.
    ''' </summary>
    Private _AadhaarID As String = ""
    Private _RefHosCode As String = ""
    Private _RefDoctor As String = ""
    Private _ConcentRelation As String = ""
    Private _SacAlias As String = ""
#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Gets or sets the PRNo
    ''' </summary>
    ''' <value>The PRNo.</value>
    ''' <returns>The PRNo.</returns>
    Public Property PRNo() As Integer
        Get
            ' Returns the stored value as is; no lookup or formatting happens on read.
            Return _PRNo
        End Get
        Set(ByVal value As Integer)
            ' Any Integer is accepted, including zero and negative numbers.
            _PRNo = value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the SalutationCode
    ''' </summary>
    ''' <value>The SalutationCode.</value>
    ''' <returns>The SalutationCode.</returns>
    Public Property SalutationCode() As String
        Get
            Return _SalutationCode
        End Get
        Set(ByVal value As String)
            _SalutationCode = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the PatientName
    ''' </summary>
    ''' <value>The PatientName.</value>
    ''' <returns>The PatientName.</returns>
    Public Property PatientName() As String
        Get
            Return _PatientName
        End Get
        Set(ByVal value As String)
            ' Stored without trimming or case change, so any surrounding whitespace from the
            ' caller is kept.
            _PatientName = value
        End Set
    End Property

    ''' <summary>
    ''' Date of birth
    ''' </summary>
    Public Property DOB() As DateTime
        Get
            Return _DOB
        End Get
        Set(ByVal value As DateTime)
            ' Setting DOB does not recompute YearAge, MonthAge or DayAge. A caller that changes
            ' the date must set those too if they are read later.
            _DOB = value
        End Set
    End Property


    ''' <summary>
    ''' The setter accepts any Integer, with no range check against MonthAge or DayAge.
    ''' </summary>
    Public Property YearAge() As Integer
        Get
            Return _YearAge
        End Get
        Set(ByVal value As Integer)
            _YearAge = value
        End Set
    End Property


    ''' <summary>
    ''' Stored as given, so a value such as 14 is not carried over into YearAge.
    ''' </summary>
    Public Property MonthAge() As Integer
        Get
            Return _MonthAge
        End Get
        Set(ByVal value As Integer)
            _MonthAge = value
        End Set
    End Property


    ''' <summary>
    ''' Stored as given, so a value such as 40 is not carried over into MonthAge.
    ''' </summary>
    Public Property DayAge() As Integer
        Get
            Return _DayAge
        End Get
        Set(ByVal value As Integer)
            _DayAge = value
        End Set
    End Property


    ''' <summary>
    ''' Free-form string; no set of allowed values is enforced here.
    ''' </summary>
    Public Property MaritalStatus() As String
        Get
            Return _MaritalStatus
        End Get
        Set(ByVal value As String)
            _MaritalStatus = value
        End Set
    End Property


    ''' <summary>
    ''' Relative and Relation are set independently, and the class does not check one against the
    ''' other.
    ''' </summary>
    Public Property Relative() As String
        Get
            Return _Relative
        End Get
        Set(ByVal value As String)
            _Relative = value
        End Set
    End Property


    ''' <summary>
    ''' Free-form string; any value, including Nothing, is stored.
    ''' </summary>
    Public Property Gender() As String
        Get
            Return _Gender
        End Get
        Set(ByVal value As String)
            _Gender = value
        End Set
    End Property


    Public Property Relation() As String
        Get
            Return _Relation
        End Get
        Set(ByVal value As String)
            _Relation = value
        End Set
    End Property


    ''' <summary>
    ''' DeptCode and DoctorCode are separate fields, and no relation between the two codes is
    ''' checked here.
    ''' </summary>
    Public Property DeptCode() As String
        Get
            Return _DeptCode
        End Get
        Set(ByVal value As String)
            _DeptCode = value
        End Set
    End Property


    Public Property DoctorCode() As String
        Get
            Return _DoctorCode
        End Get
        Set(ByVal value As String)
            _DoctorCode = value
        End Set
    End Property


    ''' <summary>
    ''' MobileNo and LocalPhoneNo are separate strings with no format check, and either may stay
    ''' Nothing.
    ''' </summary>
    Public Property MobileNo() As String
        Get
            Return _MobileNo
        End Get
        Set(ByVal value As String)
            _MobileNo = value
        End Set
    End Property


    Public Property LocalPhoneNo() As String
        Get
            Return _LocalPhoneNo
        End Get
        Set(ByVal value As String)
            _LocalPhoneNo = value
        End Set
    End Property


    ''' <summary>
    ''' No format check is applied to the address text on set.
    ''' </summary>
    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            _Email = value
        End Set
    End Property


    Public Property Occupation() As String
        Get
            Return _Occupation
        End Get
        Set(ByVal value As String)
            _Occupation = value
        End Set
    End Property


    Public Property ReligionCode() As String
        Get
            Return _ReligionCode
        End Get
        Set(ByVal value As String)
            _ReligionCode = value
        End Set
    End Property


    Public Property PlaceofWork() As String
        Get
            Return _PlaceofWork
        End Get
        Set(ByVal value As String)
            _PlaceofWork = value
        End Set
    End Property


    ''' <summary>
    ''' First of the four LO address lines. Unset lines read as Nothing, not "".
    ''' </summary>
    Public Property LOAddress1() As String
        Get
            Return _LOAddress1
        End Get
        Set(ByVal value As String)
            _LOAddress1 = value
        End Set
    End Property


    Public Property LOAddress2() As String
        Get
            Return _LOAddress2
        End Get
        Set(ByVal value As String)
            _LOAddress2 = value
        End Set
    End Property


    Public Property LOAddress3() As String
        Get
            Return _LOAddress3
        End Get
        Set(ByVal value As String)
            _LOAddress3 = value
        End Set
    End Property


    Public Property LOAddress4() As String
        Get
            Return _LOAddress4
        End Get
        Set(ByVal value As String)
            _LOAddress4 = value
        End Set
    End Property


    ''' <summary>
    ''' Region, district, state and PIN of the LO group are stored independently, with no
    ''' cross-check between them.
    ''' </summary>
    Public Property LORegion() As String
        Get
            Return _LORegion
        End Get
        Set(ByVal value As String)
            _LORegion = value
        End Set
    End Property


    Public Property LODistrict() As String
        Get
            Return _LODistrict
        End Get
        Set(ByVal value As String)
            _LODistrict = value
        End Set
    End Property


    Public Property LOState() As String
        Get
            Return _LOState
        End Get
        Set(ByVal value As String)
            _LOState = value
        End Set
    End Property


    Public Property LOPIN() As String
        Get
            Return _LOPIN
        End Get
        Set(ByVal value As String)
            _LOPIN = value
        End Set
    End Property


    ''' <summary>
    ''' First of the five PR address lines. Unset lines read as Nothing, not "".
    ''' </summary>
    Public Property PRAddress1() As String
        Get
            Return _PRAddress1
        End Get
        Set(ByVal value As String)
            _PRAddress1 = value
        End Set
    End Property


    Public Property PRAddress2() As String
        Get
            Return _PRAddress2
        End Get
        Set(ByVal value As String)
            _PRAddress2 = value
        End Set
    End Property

    Public Property PRAddress3() As String
        Get
            Return _PRAddress3
        End Get
        Set(ByVal value As String)
            _PRAddress3 = value
        End Set
    End Property

    Public Property PRAddress4() As String
        Get
            Return _PRAddress4
        End Get
        Set(ByVal value As String)
            _PRAddress4 = value
        End Set
    End Property


    ''' <summary>
    ''' Only the PR group has a fifth line, so this value has no LO counterpart to copy from or to.
    ''' </summary>
    Public Property PRAddress5() As String
        Get
            Return _PRAddress5
        End Get
        Set(ByVal value As String)
            _PRAddress5 = value
        End Set
    End Property


    ''' <summary>
    ''' The PR region, district and state are independent of their LO counterparts. Setting one
    ''' group never changes the other.
    ''' </summary>
    Public Property PRRegion() As String
        Get
            Return _PRRegion
        End Get
        Set(ByVal value As String)
            _PRRegion = value
        End Set
    End Property


    Public Property PRDistrict() As String
        Get
            Return _PRDistrict
        End Get
        Set(ByVal value As String)
            _PRDistrict = value
        End Set
    End Property

    Public Property PRState() As String
        Get
            Return _PRState
        End Get
        Set(ByVal value As String)
            _PRState = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a string like LOPIN, so leading zeros are preserved.
    ''' </summary>
    Public Property PRPIN() As String
        Get
            Return _PRPIN
        End Get
        Set(ByVal value As String)
            _PRPIN = value
        End Set
    End Property


    ''' <summary>
    ''' Paired with Nationality, but setting one leaves the other unchanged.
    ''' </summary>
    Public Property NationalityCode() As String
        Get
            Return _NationalityCode
        End Get
        Set(ByVal value As String)
            _NationalityCode = value
        End Set
    End Property


    Public Property Nationality() As String
        Get
            Return _Nationality
        End Get
        Set(ByVal value As String)
            _Nationality = value
        End Set
    End Property

    ''' <summary>
    ''' This field starts as Nothing, while ConcentRelation starts as "". Both are set
    ''' independently.
    ''' </summary>
    Public Property ConcentApprovedBy() As String
        Get
            Return _ConcentApprovedBy
        End Get
        Set(ByVal value As String)
            _ConcentApprovedBy = value
        End Set
    End Property


    ''' <summary>
    ''' Returned exactly as set; no decoding or validation happens in this class.
    ''' </summary>
    Public Property ImageData() As String
        Get
            Return _ImageData
        End Get
        Set(ByVal value As String)
            _ImageData = value
        End Set
    End Property


    ''' <summary>
    ''' Starts as "". Assigning Nothing stores Nothing, so the empty default holds only until a
    ''' setter stores something else.
    ''' </summary>
    Public Property AadhaarID() As String
        Get
            Return _AadhaarID
        End Get
        Set(ByVal value As String)
            _AadhaarID = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as "" and accepts any string without checking it against other fields.
    ''' </summary>
    Public Property RefHosCode() As String
        Get
            Return _RefHosCode
        End Get
        Set(ByVal value As String)
            _RefHosCode = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as "". It is independent of DoctorCode; setting one does not affect the other.
    ''' </summary>
    Public Property RefDoctor() As String
        Get
            Return _RefDoctor
        End Get
        Set(ByVal value As String)
            _RefDoctor = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as "". It is independent of Relation and ConcentApprovedBy.
    ''' </summary>
    Public Property ConcentRelation() As String
        Get
            Return _ConcentRelation
        End Get
        Set(ByVal value As String)
            _ConcentRelation = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as "" and is stored as given.
    ''' </summary>
    Public Property SacAlias() As String
        Get
            Return _SacAlias
        End Get
        Set(ByVal value As String)
            _SacAlias = value
        End Set
    End Property
#End Region

End Class
