' Stands in for: System.Data.OleDb.OleDbCommand. Positional ? binds; the work is done by
' OracleStandIn.StandInCommand.
Imports System.Data.Common
Imports OracleStandIn

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbCommand
        Inherits StandInCommand

        Private ReadOnly _params As New OleDbParameterCollection()

        ''' <summary>
        ''' Only a parameterless constructor exists here; the real OleDbCommand also has
        ''' constructors taking command text, a connection and a transaction.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Shadows Property Connection As OleDbConnection
            Get
                Return DirectCast(MyBase.Connection, OleDbConnection)
            End Get
            Set(value As OleDbConnection)
                MyBase.Connection = value
            End Set
        End Property

        Public Shadows Property Transaction As OleDbTransaction
            Get
                Return DirectCast(MyBase.Transaction, OleDbTransaction)
            End Get
            Set(value As OleDbTransaction)
                MyBase.Transaction = value
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As OleDbParameterCollection
            Get
                Return _params
            End Get
        End Property

        Public Shadows Function ExecuteReader() As OleDbDataReader
            Return DirectCast(MyBase.ExecuteReader(), OleDbDataReader)
        End Function

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New OleDbParameter()
        End Function

        Friend Overrides ReadOnly Property Style As BindStyle
            Get
                Return BindStyle.Positional
            End Get
        End Property

        Friend Overrides ReadOnly Property Params As StandInParameterCollection
            Get
                Return _params
            End Get
        End Property

        Friend Overrides Function NewReader() As StandInDataReader
            Return New OleDbDataReader()
        End Function

    End Class

End Namespace
