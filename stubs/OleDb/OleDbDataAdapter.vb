' Stands in for: System.Data.OleDb.OleDbDataAdapter. Fill and Update are DbDataAdapter's own,
' run through the OleDbCommand stand-ins.
Imports System.Data.Common

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' The real adapter also has a DeleteCommand typed OleDbCommand and a constructor taking two
    ''' strings; here DeleteCommand is DbDataAdapter's own.
    ''' </summary>
    Public NotInheritable Class OleDbDataAdapter
        Inherits DbDataAdapter

        Public Sub New()
        End Sub

        Public Sub New(selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand() With {.CommandText = selectCommandText, .Connection = selectConnection}
        End Sub

        Public Shadows Property SelectCommand As OleDbCommand
            Get
                Return DirectCast(MyBase.SelectCommand, OleDbCommand)
            End Get
            Set(value As OleDbCommand)
                MyBase.SelectCommand = value
            End Set
        End Property

        Public Shadows Property InsertCommand As OleDbCommand
            Get
                Return DirectCast(MyBase.InsertCommand, OleDbCommand)
            End Get
            Set(value As OleDbCommand)
                MyBase.InsertCommand = value
            End Set
        End Property

        Public Shadows Property UpdateCommand As OleDbCommand
            Get
                Return DirectCast(MyBase.UpdateCommand, OleDbCommand)
            End Get
            Set(value As OleDbCommand)
                MyBase.UpdateCommand = value
            End Set
        End Property

    End Class

End Namespace
