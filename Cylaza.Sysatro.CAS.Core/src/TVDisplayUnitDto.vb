''' <summary>
''' Property bag with no logic, holding the settings of one display unit as a flat row. TDN_SLNO and
''' EDD_Date have no initializer and keep their type defaults. TDN_NOTOKENS and the two scroll
''' durations are numeric and default to 0. The video width and height percentages and the font size
''' proportion are typed String, so any code that needs them as numbers must parse them. Most yes/no
''' style options are single Char properties, while TDC_TYPE, TDC_TOKENSPEECH and tdc_showheader are
''' full strings.
''' </summary>
Public Class TVDisplayUnitDto
    Public Property TDN_SLNO() As Int32
    Public Property TDC_DESC() As String = ""
    Public Property TDC_SHORTCODE() As String = ""
    Public Property TDC_IPTV() As Char = ""
    Public Property TDC_IPADDRESS() As String = ""
    Public Property TDN_NOTOKENS() As Integer = 0
    Public Property TDC_PID() As Char = ""
    Public Property TDC_PNAME() As Char = ""
    Public Property TDC_PPHOTO() As Char = ""
    Public Property TDC_PGENDERAGE() As Char = ""
    Public Property TDC_PCALLROOM() As Char = ""
    Public Property TDC_SCROLLNEWS() As Char = ""
    Public Property TDC_TOKENVIEW() As Char = ""
    Public Property TDC_STATUS() As Char = ""
    Public Property TDC_TYPE() As String = ""
    Public Property US_CODE() As String = ""
    Public Property EDD_Date() As Date
    Public Property MHCode() As String = ""
    Public Property tdc_videodisplay() As Char = ""
    Public Property Tdc_videopos() As String = ""
    Public Property tdn_videowidthperc() As String = ""
    Public Property TDN_VIDEOHEIGHTPERC() As String = ""
    Public Property TDN_FONTSIZEPROPORTION() As String = ""
    Public Property tdc_showheader() As String = ""
    Public Property TDN_DOCTORSCROLLDURATION() As Double = 0
    Public Property TDN_MSGSCROLLDURATION() As Double = 0
    Public Property TDC_TOKENSPEECH() As String = ""
    Public Property TDC_DISPLAYTITLE() As String = ""
    Public Property TDC_DOCTORVIEW() As Char = ""
    Public Property TDC_BILLNO() As Char = ""

End Class
