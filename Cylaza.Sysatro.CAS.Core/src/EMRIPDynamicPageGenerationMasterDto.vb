''' <summary>
''' Carries one record's values between layers as plain get/set properties over private fields, with
''' no validation or logic. It has a small group of menu fields (main menu, sub-menu id, name,
''' order, URL and a SingleUse flag) and a larger group of Ed-prefixed fields such as control type,
''' data, style and script, order, and parent and template serial numbers. Each property reads and
''' writes only its own field, so members share no state and may be set in any order. Every text
''' field starts as an empty string except EmcPageSetType, which starts as "O"; SingleUse starts
''' False. The class derives from DTO.
''' </summary>
Public Class EMRIPDynamicPageGenerationMasterDto
    Inherits DTO

    ''' <summary>
    ''' The empty-string defaults mean a fresh instance never returns Nothing from these getters,
    ''' but a caller can still store Nothing through a setter, so readers that need text should not
    ''' assume it is there.
    ''' </summary>
    Private _NMainMenu As String = ""
    Private _NSubMenuID As String = ""
    ''' <summary>
    ''' The menu order is kept as text, so any sort or arithmetic needs a conversion by the caller;
    ''' compared as strings, "10" sorts before "9".
    ''' </summary>
    Private _NmenuOrder As String = ""
    Private _NSubMenuName As String = ""
    Private _CMenuURL As String = ""
    ''' <summary>
    ''' The only non-string field in the class; it starts as False.
    ''' </summary>
    Private _SingleUse As Boolean = False

    ''' <summary>
    ''' Serial numbers, type, active state and order in this group are all stored as strings, so "1"
    ''' and "01" count as different values and nothing here checks that they are numeric.
    ''' </summary>
    Private _EdnSlno As String = ""
    Private _EdcDesc As String = ""
    Private _EdnType As String = ""
    Private _EdnActive As String = ""
    ''' <summary>
    ''' A date held as text with no format enforced; turning it back into a date is left to whoever
    ''' reads it.
    ''' </summary>
    Private _EddDate As String = ""
    Private _EdcUserCode As String = ""
    Private _EdnOrder As String = ""
    Private _EdcRepKey As String = ""
    Private _EdnParentTSlno As String = ""
    Private _EdcControlType As String = ""
    Private _EdcControlData As String = ""
    ''' <summary>
    ''' The only field with a non-empty default, so an instance whose page set type is never
    ''' assigned still reports "O".
    ''' </summary>
    Private _EmcPageSetType As String = "O"
    Private _EdcMandatory As String = ""
    Private _EdnTemplateSlno As String = ""
    Private _EdcControlStyle As String = ""
    Private _SelId As String = ""
    Private _InsertAction As String = ""
    ''' <summary>
    ''' The setter stores script text exactly as given, without escaping or checks.
    ''' </summary>
    Private _EdcControlScript As String = ""
    Private _EdnParentForm As String = ""

    Property NMainMenu() As String
        Get
            Return Me._NMainMenu
        End Get
        Set(ByVal value As String)
            Me._NMainMenu = value
        End Set
    End Property

    Property NSubMenuID() As String
        Get
            Return Me._NSubMenuID
        End Get
        Set(ByVal value As String)
            Me._NSubMenuID = value
        End Set
    End Property

    Property NmenuOrder() As String
        Get
            Return Me._NmenuOrder
        End Get
        Set(ByVal value As String)
            Me._NmenuOrder = value
        End Set
    End Property


    Property NSubMenuName() As String
        Get
            Return Me._NSubMenuName
        End Get
        Set(ByVal value As String)
            Me._NSubMenuName = value
        End Set
    End Property


    Property CMenuURL() As String
        Get
            Return Me._CMenuURL
        End Get
        Set(ByVal value As String)
            Me._CMenuURL = value
        End Set
    End Property


    Property SingleUse() As Boolean
        Get
            Return Me._SingleUse
        End Get
        Set(ByVal value As Boolean)
            Me._SingleUse = value
        End Set
    End Property


    Property EdnSlno() As String
        Get
            Return Me._EdnSlno
        End Get
        Set(ByVal value As String)
            Me._EdnSlno = value
        End Set
    End Property

    Property EdcDesc() As String
        Get
            Return Me._EdcDesc
        End Get
        Set(ByVal value As String)
            Me._EdcDesc = value
        End Set
    End Property

    Property EdnType() As String
        Get
            Return Me._EdnType
        End Get
        Set(ByVal value As String)
            Me._EdnType = value
        End Set
    End Property

    Property EdnActive() As String
        Get
            Return Me._EdnActive
        End Get
        Set(ByVal value As String)
            Me._EdnActive = value
        End Set
    End Property

    Property EddDate() As String
        Get
            Return Me._EddDate
        End Get
        Set(ByVal value As String)
            Me._EddDate = value
        End Set
    End Property

    Property EdcUserCode() As String
        Get
            Return Me._EdcUserCode
        End Get
        Set(ByVal value As String)
            Me._EdcUserCode = value
        End Set
    End Property

    Property EdnOrder() As String
        Get
            Return Me._EdnOrder
        End Get
        Set(ByVal value As String)
            Me._EdnOrder = value
        End Set
    End Property

    Property EdcRepKey() As String
        Get
            Return Me._EdcRepKey
        End Get
        Set(ByVal value As String)
            Me._EdcRepKey = value
        End Set
    End Property

    Property EdnParentTSlno() As String
        Get
            Return Me._EdnParentTSlno
        End Get
        Set(ByVal value As String)
            Me._EdnParentTSlno = value
        End Set
    End Property

    Property EdcControlType() As String
        Get
            Return Me._EdcControlType
        End Get
        Set(ByVal value As String)
            Me._EdcControlType = value
        End Set
    End Property

    Property EdcControlData() As String
        Get
            Return Me._EdcControlData
        End Get
        Set(ByVal value As String)
            Me._EdcControlData = value
        End Set
    End Property
    Property EmcPageSetType() As String
        Get
            Return Me._EmcPageSetType
        End Get
        Set(ByVal value As String)
            Me._EmcPageSetType = value
        End Set
    End Property
    Property EdcMandatory() As String
        Get
            Return Me._EdcMandatory
        End Get
        Set(ByVal value As String)
            Me._EdcMandatory = value
        End Set
    End Property

    Property EdnTemplateSlno() As String
        Get
            Return Me._EdnTemplateSlno
        End Get
        Set(ByVal value As String)
            Me._EdnTemplateSlno = value
        End Set
    End Property

    Property EdcControlStyle() As String
        Get
            Return Me._EdcControlStyle
        End Get
        Set(ByVal value As String)
            Me._EdcControlStyle = value
        End Set
    End Property

    Property SelId() As String
        Get
            Return Me._SelId
        End Get
        Set(ByVal value As String)
            Me._SelId = value
        End Set
    End Property

    Property InsertAction() As String
        Get
            Return Me._InsertAction
        End Get
        Set(ByVal value As String)
            Me._InsertAction = value
        End Set
    End Property
    Property EdcControlScript() As String
        Get
            Return Me._EdcControlScript
        End Get
        Set(ByVal value As String)
            Me._EdcControlScript = value
        End Set
    End Property
    Property EdnParentForm() As String
        Get
            Return Me._EdnParentForm
        End Get
        Set(ByVal value As String)
            Me._EdnParentForm = value
        End Set
    End Property
End Class
