''' <summary>
''' Runs a copy of the built program as its users do (mono, MONO_IOMAP=all) in a folder of its own,
''' with output\ there and the given settings written into MobileOfflineData.exe.config.
''' </summary>
Public Class ProgramRun
    Private Shared ReadOnly ProgramDir As String = AppDomain.CurrentDomain.BaseDirectory.Replace(Path.Combine("tests", "bin"), Path.Combine("src", "bin"))
    Public Shared ReadOnly SampleScript As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample_mobile_db.sql")
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly ExitCode As Integer

    ''' <summary>
    ''' settings holds pairs of name and value.
    ''' </summary>
    Public Sub New(settings As String(), ParamArray args As String())
        Directory.CreateDirectory(Path.Combine(Folder, "output"))
        For Each name In {"MobileOfflineData.exe", "System.Data.SQLite.dll", "System.Data.SQLite.dll.config", "template.db"}
            File.Copy(Path.Combine(ProgramDir, name), Path.Combine(Folder, name))
        Next
        Dim config = XDocument.Load(Path.Combine(ProgramDir, "MobileOfflineData.exe.config"))
        For i = 0 To settings.Length - 1 Step 2
            Dim name = settings(i)
            config...<setting>.Single(Function(s) s.@name = name).<value>.Single().Value = settings(i + 1)
        Next
        config.Save(Path.Combine(Folder, "MobileOfflineData.exe.config"))
        Dim start As New ProcessStartInfo("mono", "MobileOfflineData.exe """ & String.Join(""" """, args) & """") With {
            .WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using program = Process.Start(start)
            program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            ExitCode = program.ExitCode
        End Using
    End Sub

    ''' <summary>
    ''' Starts the SQL Server stand-in (user sa, password secret) and returns its address.
    ''' </summary>
    Public Shared Function StartServer(Optional script As String = Nothing) As String
        Return "127.0.0.1," & New SqlServerStandIn(If(script, SampleScript), "sa", "secret").Start(0)
    End Function

    Public Function OutputFiles() As String()
        Return Directory.GetFiles(Path.Combine(Folder, "output")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    Public Function Log() As String()
        Return File.ReadAllLines(Path.Combine(Folder, "MobileOfflineDataLog.txt"))
    End Function

    ''' <summary>
    ''' Rows of a query on a produced file, each row's values joined with |.
    ''' </summary>
    Public Function Rows(file As String, sql As String) As String()
        Dim result As New List(Of String)
        Using connection As New SQLiteConnection("Data Source=" & Path.Combine(Folder, "output", file))
            connection.Open()
            Using reader = New SQLiteCommand(sql, connection).ExecuteReader()
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    result.Add(String.Join("|", values))
                End While
            End Using
        End Using
        Return result.ToArray()
    End Function
End Class
