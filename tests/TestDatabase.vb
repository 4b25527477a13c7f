Imports System.IO
Imports Mono.Data.Sqlite
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One SQLite database built from db/schema.sql in a temporary folder, and an INI file whose
''' [CALREVEL] and [HODB] sections point at it, named by CALREVEL_INI. Reset empties every table.
''' </summary>
Friend Module TestDatabase
    Private mFolder As String

    Friend Sub Reset()
        If mFolder Is Nothing Then
            mFolder = Path.Combine(Path.GetTempPath(), "loyalty-tests-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(mFolder)
            Dim connection As String = "ConnectionString=Data Source=" & Path.Combine(mFolder, "loyalty.db") & vbLf
            File.WriteAllText(Path.Combine(mFolder, "Calrevel.ini"), "[CALREVEL]" & vbLf & connection & "[HODB]" & vbLf & connection)
            Environment.SetEnvironmentVariable("CALREVEL_INI", Path.Combine(mFolder, "Calrevel.ini"))
            Execute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        End If
        For Each table As String In {"tblLoyaltyModuleConfig", "tblLoyaltyOfflineUpdate", "tblLoyaltyFailedPointsPayment", "tblItem", "tblTicketType", "tblFilm", "tblConcessonItems", "tblPricesAll"}
            Execute("DELETE FROM " & table)
        Next
    End Sub

    ''' <summary>
    ''' Runs SQL with @p0, @p1... taking the given values.
    ''' </summary>
    Friend Function Execute(ByVal sql As String, ParamArray values() As Object) As Integer
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(mFolder, "loyalty.db"))
            connection.Open()
            Using command As New SqliteCommand(sql, connection)
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return command.ExecuteNonQuery()
            End Using
        End Using
    End Function

    Friend Function Rows(ByVal sql As String) As List(Of Object())
        Rows = New List(Of Object())
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(mFolder, "loyalty.db"))
            connection.Open()
            Using command As New SqliteCommand(sql, connection), reader As SqliteDataReader = command.ExecuteReader()
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    Rows.Add(values)
                End While
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A tblLoyaltyModuleConfig row for client, app and card type, with the given connector,
    ''' cinema, logging level and service settings.
    ''' </summary>
    Friend Sub AddConfig(ByVal clientId As String, ByVal appId As String, ByVal cardType As String, ByVal connectorProgId As String, Optional ByVal cinemaId As String = "1001", Optional ByVal loggingLevel As Integer = 0, Optional ByVal serviceSettings As String = "", Optional ByVal useXmlConversion As String = "N")
        Execute("INSERT INTO tblLoyaltyModuleConfig (LMC_strClientId, LMC_strApplicationId, LMC_strCardType, LMC_strConnectorProgId, LMC_strCinemaID, LMC_strHOServerID, LMC_intLoggingLevel, LMC_strServiceSettings1, LMC_strUseLoyalXmlConversion) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                clientId, appId, cardType, connectorProgId, cinemaId, "HO1", loggingLevel, serviceSettings, useXmlConversion)
    End Sub

    ''' <summary>
    ''' What the action writes to standard error, where Config.LogMessage logs.
    ''' </summary>
    Friend Function CaptureLog(ByVal action As Action) As String
        Dim original As TextWriter = Console.Error
        Dim log As New StringWriter
        Console.SetError(log)
        Try
            action()
        Finally
            Console.SetError(original)
        End Try
        Return log.ToString()
    End Function
End Module
