' Stands in for: System.Data.OracleClient.OracleCommand. :name binds; the work is done by
' OracleStandIn.StandInCommand.
Imports System.Data.Common
Imports OracleStandIn

Namespace Global.System.Data.OracleClient

    Public NotInheritable Class OracleCommand
        Inherits StandInCommand

        Private ReadOnly _params As New OracleParameterCollection()

        ''' <summary>
        ''' Only a parameterless constructor exists here; the real OracleCommand also has
        ''' constructors taking command text, a connection and a transaction.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Shadows Property Connection As OracleConnection
            Get
                Return DirectCast(MyBase.Connection, OracleConnection)
            End Get
            Set(value As OracleConnection)
                MyBase.Connection = value
            End Set
        End Property

        Public Shadows Property Transaction As OracleTransaction
            Get
                Return DirectCast(MyBase.Transaction, OracleTransaction)
            End Get
            Set(value As OracleTransaction)
                MyBase.Transaction = value
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As OracleParameterCollection
            Get
                Return _params
            End Get
        End Property

        Public Shadows Function ExecuteReader() As OracleDataReader
            Return DirectCast(MyBase.ExecuteReader(), OracleDataReader)
        End Function

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New OracleParameter()
        End Function

        Friend Overrides ReadOnly Property Style As BindStyle
            Get
                Return BindStyle.Named
            End Get
        End Property

        Friend Overrides ReadOnly Property Params As StandInParameterCollection
            Get
                Return _params
            End Get
        End Property

        Friend Overrides Function NewReader() As StandInDataReader
            Return New OracleDataReader()
        End Function

    End Class

End Namespace
