' Manages six OleDb connections, one per appSettings key, each with its own trio of methods: open
' when needed, hand out the connection, and close it. A caller opens a connection, fetches it
' through the matching accessor to run commands, then closes it. The open and close methods check
' the current state first, so calling either one twice does nothing extra.
Imports System.Configuration
Public Class ClassDbConnection
    ''' <summary>
    ''' Each instance owns its own six connections. Two instances never share one, and nothing in
    ''' this class disposes them.
    ''' </summary>
    Dim cn As New OleDb.OleDbConnection
    Dim cnPastry As New OleDb.OleDbConnection
    Dim cnTelemate As New OleDb.OleDbConnection
    Dim cnClinical As New OleDb.OleDbConnection
    Dim cnAccounts As New OleDb.OleDbConnection
    Dim cnMast As New OleDb.OleDbConnection

    ''' <summary>
    ''' A missing appSettings key does not fail here. The failure only appears when that connection
    ''' is opened.
    ''' </summary>
    Public Sub New()

        cn.ConnectionString = ConfigurationManager.AppSettings("cString")
        cnPastry.ConnectionString = ConfigurationManager.AppSettings("cPastry")
        cnTelemate.ConnectionString = ConfigurationManager.AppSettings("cTelemate")
        cnClinical.ConnectionString = ConfigurationManager.AppSettings("cClinical")
        cnAccounts.ConnectionString = ConfigurationManager.AppSettings("cAccounts")
        cnMast.ConnectionString = ConfigurationManager.AppSettings("cMast")

    End Sub


    ''' <summary>
    ''' Opens only from Closed or Broken, so calling this again while the connection is already open
    ''' does nothing.
    ''' </summary>
    Public Sub DbConnection()

        If cn.State = ConnectionState.Closed Or cn.State = ConnectionState.Broken Then
            cn.Open()
        End If

    End Sub

    ''' <summary>
    ''' Returns the live connection itself, typed as Object, so callers must cast it to
    ''' OleDbConnection.
    ''' </summary>
    Public Function DbObject() As Object
        Return cn
    End Function

    ''' <summary>
    ''' Closes the connection from any state other than Closed, including Broken.
    ''' </summary>
    Public Sub DbConnectionclose()
        If cn.State <> ConnectionState.Closed Then
            cn.Close()
        End If
    End Sub

    ''' <summary>
    ''' Uses the same open, get and close pattern as the default connection.
    ''' </summary>
    Public Sub DbConnectionPastry()

        If cnPastry.State = ConnectionState.Closed Or cnPastry.State = ConnectionState.Broken Then
            cnPastry.Open()
        End If

    End Sub

    Public Function DbObjectPastry() As Object
        Return cnPastry
    End Function

    Public Sub DbConnectionclosePastry()
        If cnPastry.State <> ConnectionState.Closed Then
            cnPastry.Close()
        End If
    End Sub

    Public Sub DbConnectionTelemate()

        If cnTelemate.State = ConnectionState.Closed Or cnTelemate.State = ConnectionState.Broken Then
            cnTelemate.Open()
        End If

    End Sub

    Public Function DbObjectTelemate() As Object
        Return cnTelemate
    End Function

    Public Sub DbConnectioncloseTelemate()
        If cnTelemate.State <> ConnectionState.Closed Then
            cnTelemate.Close()
        End If
    End Sub

    Public Sub DbConnectionClinical()

        If cnClinical.State = ConnectionState.Closed Or cnClinical.State = ConnectionState.Broken Then
            cnClinical.Open()
        End If

    End Sub

    Public Function DbObjectClinical() As Object
        Return cnClinical
    End Function

    Public Sub DbConnectioncloseClinical()
        If cnClinical.State <> ConnectionState.Closed Then
            cnClinical.Close()
        End If
    End Sub

    Public Sub DbConnectionAccounts()

        If cnAccounts.State = ConnectionState.Closed Or cnAccounts.State = ConnectionState.Broken Then
            cnAccounts.Open()
        End If

    End Sub

    Public Function DbObjectAccounts() As Object
        Return cnAccounts
    End Function

    Public Sub DbConnectioncloseAccounts()
        If cnAccounts.State <> ConnectionState.Closed Then
            cnAccounts.Close()
        End If
    End Sub

    Public Sub DbConnectionMast()

        If cnMast.State = ConnectionState.Closed Or cnMast.State = ConnectionState.Broken Then
            cnMast.Open()
        End If

    End Sub

    Public Function DbObjectMast() As Object
        Return cnMast
    End Function

    ''' <summary>
    ''' Last connection in the set, handled the same way as the other five.
    ''' </summary>
    Public Sub DbConnectioncloseMast()
        If cnMast.State <> ConnectionState.Closed Then
            cnMast.Close()
        End If
    End Sub

End Class
