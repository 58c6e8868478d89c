' Packages the inputs for loading a remittance XML file: header values, user and code selectors,
' the parsed XmlDocument, and a single XmlNode within it.
Imports System.Xml

Public Class EclaimRemitanceLoadxmlDto
    Public Property RecordCount() As Integer
    ''' <summary>
    ''' The transaction date is kept both as text here and as a Date in Trdate, and nothing keeps
    ''' the two consistent.
    ''' </summary>
    Public Property Ttansdate() As String
    Public Property Trdate() As Date
    Public Property SenderID() As String
    Public Property FileID() As String
    Public Property UserID() As String
    Public Property txtfilename() As String
    Public Property txtsenderID() As String
    Public Property hosmulti() As String
    Public Property MHcode() As String
    Public Property XMLDoc() As XmlDocument
    Public Property XMLNode() As XmlNode
End Class
