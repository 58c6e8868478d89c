''' <summary>
''' Incident record built on DTO, exposing public fields instead of properties. Most text fields
''' start empty. US_Code, UIC_INCIIMMREMACTTAKEN, UIC_HSDOCODE, UIC_REGIDOCODE and mh_code have no
''' initializer, so they are Nothing until assigned. The three Date fields hold Date's default value
''' until set.
''' </summary>
Public Class UnusualIncidentDto
    Inherits DTO

    Public US_Code As String
    Public UIN_SLNO As String = ""
    Public UID_DATEOFINCI As Date
    Public UID_DATEOFREPORT As Date
    Public UIC_INCIDESC As String = ""
    Public UIC_INCIIMMREMACTTAKEN As String
    Public UIC_HSDOCODE As String
    Public UID_EDDATE As Date
    Public UIC_REGIDOCODE As String
    Public UIC_ATTSEDOCODE As String = ""
    Public UIC_SRACTIONAPP As String = ""
    Public UIC_SRCAUSEINCI As String = ""
    Public UIC_SRINCIREPEATED As String = ""
    Public UIC_SRINDRESPOSIBLE As String = ""
    Public UIC_SRFURCOMMENTS As String = ""
    Public UIC_SRNUREDUCOMMENTS As String = ""
    Public mh_code As String

End Class
