' Stand-in for the Windows OLE DB providers: commands, parameters, readers and the data adapter
' (see OleDbConnection.vb). Results are read whole into a DataTable, as the provider's
' client-side cursor would hold them, so several readers stay open on one connection.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property Value As Object
    End Class

    Public Class OleDbParameterCollection
        Inherits Collections.ObjectModel.Collection(Of OleDbParameter)

        Public Function AddWithValue(ByVal ParameterName As String, ByVal Value As Object) As OleDbParameter
            Dim objParameter As New OleDbParameter With {.ParameterName = ParameterName, .Value = Value}
            Add(objParameter)
            Return objParameter
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Public Property CommandText As String
        ''' <summary>
        ''' CommandType is kept but never read, so a command set to StoredProcedure still runs
        ''' CommandText as SQL text.
        ''' </summary>
        Public Property CommandType As CommandType = CommandType.Text
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal CommandText As String, Optional ByVal Connection As OleDbConnection = Nothing)
            Me.CommandText = CommandText
            Me.Connection = Connection
        End Sub

        ''' <summary>Runs the translated text on SQLite with the parameters bound in order.</summary>
        Private Function Prepare() As SqliteCommand
            If Connection Is Nothing OrElse Connection.State <> ConnectionState.Open Then
                Throw New InvalidOperationException("The command requires an open and available Connection.")
            End If
            Dim objCommand As New SqliteCommand(JetSql.Translate(CommandText, Connection.Provider), Connection.SqliteConnection)
            For i As Integer = 0 To Parameters.Count - 1
                objCommand.Parameters.Add(New SqliteParameter("@p" & i, JetSql.ToStored(Parameters(i).Value)))
            Next
            Return objCommand
        End Function

        Private Function Run(Of T)(ByVal Work As Func(Of SqliteCommand, T)) As T
            Using objCommand As SqliteCommand = Prepare()
                Try
                    Return Work(objCommand)
                Catch ex As SqliteException
                    Throw JetSql.ToOleDbException(ex)
                End Try
            End Using
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Run(Function(c) c.ExecuteNonQuery())
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return Run(Function(c) New OleDbDataReader(c))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A forward-only view of a result that was read whole.</summary>
    Public Class OleDbDataReader
        Implements IDisposable
        Private ReadOnly objTable As DataTable
        Private ReadOnly Names As New List(Of String)
        Private Position As Integer = -1
        Public ReadOnly Property RecordsAffected As Integer
        Private IsClosed As Boolean

        Friend ReadOnly Property Table As DataTable
            Get
                Return objTable
            End Get
        End Property

        Friend Sub New(ByVal objCommand As SqliteCommand)
            Using objReader As SqliteDataReader = objCommand.ExecuteReader()
                objTable = JetSql.Load(objReader, Names)
                objReader.Close()
                RecordsAffected = objReader.RecordsAffected
            End Using
        End Sub

        Public Function Read() As Boolean
            ' Read after Close returns False here, while the real reader throws
            ' InvalidOperationException.
            If IsClosed OrElse Position + 1 >= objTable.Rows.Count Then Return False
            Position += 1
            Return True
        End Function

        Public ReadOnly Property HasRows As Boolean
            Get
                Return objTable.Rows.Count > 0
            End Get
        End Property

        Public Function GetOrdinal(ByVal Name As String) As Integer
            For i As Integer = 0 To Names.Count - 1
                If String.Equals(Names(i), Name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Throw New IndexOutOfRangeException(Name)
        End Function

        Public Function GetValue(ByVal Ordinal As Integer) As Object
            If Position < 0 OrElse Position >= objTable.Rows.Count Then Throw New InvalidOperationException("No data exists for the row/column.")
            Return objTable.Rows(Position)(Ordinal)
        End Function

        Default Public ReadOnly Property Item(ByVal Name As String) As Object
            Get
                Return GetValue(GetOrdinal(Name))
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Ordinal As Integer) As Object
            Get
                Return GetValue(Ordinal)
            End Get
        End Property

        Public Sub Close()
            IsClosed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    ''' <summary>Fills DataSets and DataTables from a select command.</summary>
    Public Class OleDbDataAdapter
        Implements IDisposable
        Public Property SelectCommand As OleDbCommand

        Public Sub New()
        End Sub

        Public Sub New(ByVal SelectCommand As OleDbCommand)
            Me.SelectCommand = SelectCommand
        End Sub

        ''' <summary>Adds the rows to the DataSet's table "Table", which is made when missing.</summary>
        Public Function Fill(ByVal objDataSet As DataSet) As Integer
            If Not objDataSet.Tables.Contains("Table") Then objDataSet.Tables.Add("Table")
            Return Fill(objDataSet.Tables("Table"))
        End Function

        ''' <summary>Adds the rows to the table, with the columns it lacks; a row whose key is there already replaces it.</summary>
        Public Function Fill(ByVal objTable As DataTable) As Integer
            ' Fill here needs the connection to be open already, because Prepare throws otherwise.
            ' The real DataAdapter opens a closed connection itself and closes it again after
            ' filling.
            Dim objResult As DataTable = SelectCommand.ExecuteReader().Table
            For Each objColumn As DataColumn In objResult.Columns
                If Not objTable.Columns.Contains(objColumn.ColumnName) Then objTable.Columns.Add(objColumn.ColumnName, objColumn.DataType)
            Next
            objTable.BeginLoadData()
            For Each objRow As DataRow In objResult.Rows
                Dim Values(objTable.Columns.Count - 1) As Object
                For Each objColumn As DataColumn In objResult.Columns
                    Values(objTable.Columns(objColumn.ColumnName).Ordinal) = objRow(objColumn)
                Next
                objTable.LoadDataRow(Values, True)
            Next
            objTable.EndLoadData()
            Return objResult.Rows.Count
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
