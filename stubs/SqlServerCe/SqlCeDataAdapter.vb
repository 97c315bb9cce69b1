' Stands in for System.Data.SqlServerCe.SqlCeDataAdapter and SqlCeCommandBuilder (commands built from the select's schema).
Namespace System.Data.SqlServerCe

    Public Class SqlCeDataAdapter
        Inherits DbDataAdapter

        Public Event RowUpdating As EventHandler(Of RowUpdatingEventArgs)

        Public Sub New()
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As SqlCeConnection)
            SelectCommand = New SqlCeCommand(selectCommandText, selectConnection)
        End Sub

        Public Sub New(ByVal selectCommand As SqlCeCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Shadows Property SelectCommand As SqlCeCommand
            Get
                Return CType(MyBase.SelectCommand, SqlCeCommand)
            End Get
            Set(value As SqlCeCommand)
                MyBase.SelectCommand = value
            End Set
        End Property

        Protected Overrides Sub OnRowUpdating(value As RowUpdatingEventArgs)
            RaiseEvent RowUpdating(Me, value)
        End Sub
    End Class

    Public Class SqlCeCommandBuilder
        Inherits DbCommandBuilder

        Public Sub New()
        End Sub

        Public Sub New(ByVal adapter As SqlCeDataAdapter)
            DataAdapter = adapter
        End Sub

        Public Shadows Property DataAdapter As SqlCeDataAdapter
            Get
                Return CType(MyBase.DataAdapter, SqlCeDataAdapter)
            End Get
            Set(value As SqlCeDataAdapter)
                MyBase.DataAdapter = value
            End Set
        End Property

        Protected Overrides Sub SetRowUpdatingHandler(adapter As DbDataAdapter)
            Dim a = CType(adapter, SqlCeDataAdapter)
            If a Is MyBase.DataAdapter Then
                RemoveHandler a.RowUpdating, AddressOf OnRowUpdating
            Else
                AddHandler a.RowUpdating, AddressOf OnRowUpdating
            End If
        End Sub

        Private Sub OnRowUpdating(sender As Object, e As RowUpdatingEventArgs)
            RowUpdatingHandler(e)
        End Sub

        ''' <summary>
        ''' Empty in this stub, so the generated parameters get no provider-specific type; SQL
        ''' Server Compact's builder sets each parameter's SqlDbType from the schema row.
        ''' </summary>
        Protected Overrides Sub ApplyParameterInfo(parameter As DbParameter, row As DataRow, statementType As StatementType, whereClause As Boolean)
        End Sub

        Protected Overrides Function GetParameterName(parameterOrdinal As Integer) As String
            Return "@p" & parameterOrdinal
        End Function

        Protected Overrides Function GetParameterName(parameterName As String) As String
            Return "@" & parameterName
        End Function

        Protected Overrides Function GetParameterPlaceholder(parameterOrdinal As Integer) As String
            Return "@p" & parameterOrdinal
        End Function
    End Class

End Namespace
