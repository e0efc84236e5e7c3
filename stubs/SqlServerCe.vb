' Stand-in for System.Data.SqlServerCe (SQL Server Compact), which no registry serves.
' Only the members ObbeLia calls; the work is handed on to System.Data.SQLite on the same file,
' so a legacy project.sdf is read and written as a SQLite database.
Imports System.Data.SQLite

Namespace System.Data.SqlServerCe

    Friend Module SqlCeConnectionString
        ' "Data Source = <path>" as ObbeLia writes it, handed on as a SQLite connection string.
        Function ToSQLite(sConnectionString As String) As String
            Dim b As New Common.DbConnectionStringBuilder()
            b.ConnectionString = sConnectionString
            ' Only the Data Source keyword is carried over. Any other keyword in a SQL Server
            ' Compact connection string, such as a password, is dropped here instead of being
            ' applied.
            Return "Data Source=" & CStr(b("Data Source")).Trim() & ";Version=3;"
        End Function
    End Module

    Public Class SqlCeConnection
        Implements IDisposable
        Friend ReadOnly Inner As SQLiteConnection

        Public Sub New(sConnectionString As String)
            Inner = New SQLiteConnection(ToSQLite(sConnectionString))
        End Sub
        Public Sub Open()
            Inner.Open()
        End Sub
        Public Sub Close()
            Inner.Close()
        End Sub
        Public Function CreateCommand() As SqlCeCommand
            Return New SqlCeCommand("", Me)
        End Function
        Public Function GetSchema(sCollection As String) As DataTable
            Return Inner.GetSchema(sCollection)
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class SqlCeCommand
        Implements IDisposable
        Friend ReadOnly Inner As SQLiteCommand

        Public Sub New(sSQL As String, cn As SqlCeConnection)
            Inner = New SQLiteCommand(sSQL, cn.Inner)
        End Sub
        Public Property CommandText As String
            Get
                Return Inner.CommandText
            End Get
            Set(value As String)
                Inner.CommandText = value
            End Set
        End Property
        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function
        ''' <summary>
        ''' Returns a DbDataReader rather than the SqlCeDataReader of SQL Server Compact, so members
        ''' that exist only on that class are not available.
        ''' </summary>
        Public Function ExecuteReader() As Common.DbDataReader
            Return Inner.ExecuteReader()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class SqlCeDataAdapter
        Private ReadOnly Inner As SQLiteDataAdapter

        Public Sub New(sSQL As String, cn As SqlCeConnection)
            Inner = New SQLiteDataAdapter(sSQL, cn.Inner)
        End Sub
        Public Function Fill(dt As DataTable) As Integer
            Return Inner.Fill(dt)
        End Function
    End Class

    Public Class SqlCeEngine
        Implements IDisposable
        Private ReadOnly sPath As String

        Public Sub New(sConnectionString As String)
            Dim b As New Common.DbConnectionStringBuilder()
            b.ConnectionString = sConnectionString
            sPath = CStr(b("Data Source")).Trim()
        End Sub
        Public Sub CreateDatabase()
            ' An existing file raises an IOException here, where SQL Server Compact raises a
            ' SqlCeException.
            If IO.File.Exists(sPath) Then Throw New IO.IOException("The database file already exists: " & sPath)
            SQLiteConnection.CreateFile(sPath)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace ErikEJ.SqlCe

    ' Stand-in for ErikEJ.SqlCe.SqlCeBulkCopy: inserts a DataTable's rows into a table of the
    ' SqlCeConnection above, one parameterised INSERT a row in one transaction.
    Public Class SqlCeBulkCopy
        Private ReadOnly cn As System.Data.SqlServerCe.SqlCeConnection
        Public Property DestinationTableName As String
        Public ReadOnly Property ColumnMappings As New SqlCeBulkCopyColumnMappingCollection

        Public Sub New(cn As System.Data.SqlServerCe.SqlCeConnection)
            Me.cn = cn
        End Sub

        Public Sub WriteToServer(dt As DataTable)
            Dim maps As List(Of KeyValuePair(Of String, String)) = ColumnMappings
            If maps.Count = 0 Then
                maps = New List(Of KeyValuePair(Of String, String))
                For Each c As DataColumn In dt.Columns
                    maps.Add(New KeyValuePair(Of String, String)(c.ColumnName, c.ColumnName))
                Next
            End If
            Dim sCols As New List(Of String), sParms As New List(Of String)
            For i = 0 To maps.Count - 1
                sCols.Add("[" & maps(i).Value.Replace("]", "]]") & "]")
                sParms.Add("@p" & i)
            Next
            Dim sSQL = "INSERT INTO [" & DestinationTableName.Replace("]", "]]") & "] (" & String.Join(", ", sCols) & ") VALUES (" & String.Join(", ", sParms) & ")"
            Using tr = cn.Inner.BeginTransaction()
                For Each row As DataRow In dt.Rows
                    Using cm As New SQLiteCommand(sSQL, cn.Inner, tr)
                        For i = 0 To maps.Count - 1
                            cm.Parameters.AddWithValue("@p" & i, row(maps(i).Key))
                        Next
                        cm.ExecuteNonQuery()
                    End Using
                Next
                tr.Commit()
            End Using
        End Sub
    End Class

    Public Class SqlCeBulkCopyColumnMappingCollection
        Inherits List(Of KeyValuePair(Of String, String))
        Public Overloads Sub Add(sSource As String, sDestination As String)
            Add(New KeyValuePair(Of String, String)(sSource, sDestination))
        End Sub
    End Class

End Namespace
