Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports Calrevel.Common
Imports Mono.Data.Sqlite

' Stand-in for the maker's database engine Calrevel.Data, which talks to SQL Server. SQL Server
' can't be had here, so the engine hands the SQL on to SQLite through Mono.Data.Sqlite, after
' mapping the four SQL Server forms that the client uses to SQLite's.
Namespace Calrevel.Data
    Public Interface IDcEngine
        Inherits IDisposable
        Function Exec(ByVal sql As String) As Boolean
    End Interface

    ''' <summary>
    ''' Rows read by GetList or OpenResultSet, walked with MoveNext; field names ignore case.
    ''' </summary>
    Public Class DCList
        Private ReadOnly mRows As New List(Of Dictionary(Of String, Object))
        Private mIndex As Integer = -1

        Friend Sub New(ByVal reader As IDataReader)
            While reader.Read()
                Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To reader.FieldCount - 1
                    row(reader.GetName(i)) = reader.GetValue(i)
                Next
                mRows.Add(row)
            End While
        End Sub

        Public Function MoveNext() As Boolean
            mIndex += 1
            Return mIndex < mRows.Count
        End Function

        Public Function Fields(ByVal name As String) As StrongBox(Of Object)
            Return New StrongBox(Of Object)(mRows(mIndex)(name))
        End Function
    End Class

    Public Class DCEngine
        Implements IDcEngine

        Private mConnection As SqliteConnection
        Private mResults As DCList

        Public Property AppId As String
        Public Property UseINI As Boolean
        Public Property ConnectionString As String
        Public Property NetworkFailure As Boolean
        Public Property ExecRowsAffected As Integer

        ''' <summary>
        ''' 1 when the connection opens, else 0. The arguments are not used: the connection string
        ''' (from the INI file with UseINI) carries everything.
        ''' </summary>
        Public Function OpenConnection(ByVal server As String, ByVal database As String, ByVal user As String, ByVal password As String, ByVal options As String) As Integer
            Try
                mConnection = New SqliteConnection(If(UseINI, ReadIniConnectionString(), ConnectionString))
                mConnection.Open()
                NetworkFailure = False
                Return 1
            Catch ex As Exception
                NetworkFailure = True
                mConnection = Nothing
                Config.LogMessage("Calrevel.Data", "OpenConnection failed for AppId '" & AppId & "'", ex)
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Section [AppId], key ConnectionString, of the file named by CALREVEL_INI, else of
        ''' Calrevel.ini in the working directory.
        ''' </summary>
        Private Function ReadIniConnectionString() As String
            Dim path As String = Environment.GetEnvironmentVariable("CALREVEL_INI")
            If String.IsNullOrEmpty(path) Then path = "Calrevel.ini"
            Dim section As String = Nothing
            For Each line As String In File.ReadAllLines(path)
                line = line.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2).Trim()
                ElseIf String.Equals(section, AppId, StringComparison.OrdinalIgnoreCase) AndAlso line.Contains("=") Then
                    Dim key As String = line.Substring(0, line.IndexOf("=")).Trim()
                    If String.Equals(key, "ConnectionString", StringComparison.OrdinalIgnoreCase) Then Return line.Substring(line.IndexOf("=") + 1).Trim()
                End If
            Next
            Throw New InvalidOperationException("No ConnectionString in section [" & AppId & "] of " & path)
        End Function

        ''' <summary>
        ''' Runs one statement; its SQL Server forms are mapped first, and the connection is opened
        ''' when it is not open.
        ''' </summary>
        Private Function Run(Of T)(ByVal sql As String, ByVal action As Func(Of SqliteCommand, T), ByRef result As T) As Boolean
            Try
                If mConnection Is Nothing AndAlso OpenConnection("", "", "", "", "") <> 1 Then Return False
                Using command As New SqliteCommand(ToSqlite(sql), mConnection)
                    result = action(command)
                End Using
                Return True
            Catch ex As Exception
                Config.LogMessage("Calrevel.Data", "Failed: " & sql, ex)
                Return False
            End Try
        End Function

        Private Shared Function ToSqlite(ByVal sql As String) As String
            sql = Regex.Replace(sql, "\bdbo\.", "", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bgetdate\(\)", "CURRENT_TIMESTAMP", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bIsNull\(", "IFNULL(", RegexOptions.IgnoreCase)
            Return Regex.Replace(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function

        Public Function Exec(ByVal sql As String) As Boolean Implements IDcEngine.Exec
            Return Run(sql, Function(command) command.ExecuteNonQuery(), ExecRowsAffected)
        End Function

        Public Function GetList(ByVal sql As String, ByRef list As DCList) As Boolean
            Return Run(sql, Function(command) ReadList(command), list)
        End Function

        Private Shared Function ReadList(ByVal command As SqliteCommand) As DCList
            Using reader As SqliteDataReader = command.ExecuteReader()
                Return New DCList(reader)
            End Using
        End Function

        Public Function OpenResultSet(ByVal sql As String) As Boolean
            Return GetList(sql, mResults)
        End Function

        Public Function ResultsMoveNextRow() As Boolean
            Return mResults IsNot Nothing AndAlso mResults.MoveNext()
        End Function

        ''' <summary>
        ''' The field of the current row; NULL gives "".
        ''' </summary>
        Public Function ResultsValueNoNull(ByVal field As String) As Object
            Dim value As Object = mResults.Fields(field).Value
            Return If(IsDBNull(value), "", value)
        End Function

        Public Sub ResultsClear()
            mResults = Nothing
        End Sub

        ''' <summary>
        ''' A quoted literal with single quotes doubled; Nothing gives NULL.
        ''' </summary>
        Public Shared Function SQLServerStr(ByVal value As Object) As String
            If value Is Nothing Then Return "NULL"
            Return "'" & CStr(value).Replace("'", "''") & "'"
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If mConnection IsNot Nothing Then mConnection.Close()
            mConnection = Nothing
        End Sub
    End Class
End Namespace
