''' <summary>
''' Runs the program once for all flagged profiles against the sample database.
''' </summary>
Public Class AllProfilesRun
    Public ReadOnly Address As String = ProgramRun.StartServer()
    ''' <summary>
    ''' No profile arguments after address, database, user and password, so the program handles
    ''' every flagged profile; the empty settings array keeps the copied config unchanged.
    ''' </summary>
    Public ReadOnly Run As New ProgramRun({}, Address, "sample_mobile_db", "sa", "secret")
End Class

''' <summary>
''' As an xUnit class fixture, one AllProfilesRun is shared by all tests here, so the program runs
''' once and most tests only read its output.
''' </summary>
Public Class JobTests
    Implements IClassFixture(Of AllProfilesRun)

    Private ReadOnly all As AllProfilesRun

    Public Sub New(fixture As AllProfilesRun)
        all = fixture
    End Sub

    <Fact>
    Public Sub AllFlaggedProfilesGetOneFileEachWithTheirOwnRows()
        ' A completed run exits with 1; a missing connection part exits with 0.
        Assert.Equal(1, all.Run.ExitCode)
        ' Each file is named after a profile's two values joined by an underscore; OutputFiles
        ' sorts the names.
        Assert.Equal({"10_1.db", "20_2.db"}, all.Run.OutputFiles())
        Assert.Equal({"CU001", "CU002"}, all.Run.Rows("10_1.db", "select code from tbl_Client order by code"))
        Assert.Equal({"CU101"}, all.Run.Rows("20_2.db", "select code from tbl_Client"))
        ' Rows joins a row's columns with |, so "INV|1003" is docType INV with lastNumber 1003.
        Assert.Equal({"INV|1003", "REC|57"}, all.Run.Rows("10_1.db", "select docType, lastNumber from tbl_Sequences order by docType"))
    End Sub

    <Fact>
    Public Sub OneProfileFromSixArgumentsOrFromTwoWithTheSettingsConnection()
        Dim six As New ProgramRun({}, all.Address, "sample_mobile_db", "sa", "secret", "20", "2")
        Assert.Equal({"20_2.db"}, six.OutputFiles())
        ' With two arguments, the server, user and password come from settings written into the
        ' copied config.
        Dim two As New ProgramRun({"DBServer", all.Address, "DBUsername", "sa", "DBPassword", "secret"}, "10", "1")
        Assert.Equal({"10_1.db"}, two.OutputFiles())
        Assert.Equal({"CU001", "CU002"}, two.Rows("10_1.db", "select code from tbl_Client order by code"))
    End Sub

    <Fact>
    Public Sub MissingConnectionPartEndsWithZeroAndWritesNothing()
        ' An empty password counts as a missing part: no output and not even a log file.
        Dim run As New ProgramRun({}, all.Address, "sample_mobile_db", "sa", "")
        Assert.Equal(0, run.ExitCode)
        Assert.Empty(run.OutputFiles())
        Assert.False(File.Exists(Path.Combine(run.Folder, "MobileOfflineDataLog.txt")))
    End Sub

    <Fact>
    Public Sub ValuesLandAsValuesAndTheKeyIsLeftToSQLite()
        Assert.Equal({"1|CU001|O'Brien Market|null|1250.5", "2|CU002|Corner Shop|text|0"},
                     all.Run.Rows("10_1.db", "select _id, code, name, typeof(address), balance from tbl_Client order by _id"))
        ' A regional format with a decimal comma (Greek) leaves numbers as they are.
        Dim locale = Environment.GetEnvironmentVariable("LC_ALL")
        ' The child process inherits this variable, so mono runs under a decimal-comma culture; it
        ' is restored straight after.
        Environment.SetEnvironmentVariable("LC_ALL", "el_GR.UTF-8")
        Dim greek As New ProgramRun({}, all.Address, "sample_mobile_db", "sa", "secret", "10", "1")
        Environment.SetEnvironmentVariable("LC_ALL", locale)
        Assert.Equal({"1250.5", "0"}, greek.Rows("10_1.db", "select balance from tbl_Client order by _id"))
    End Sub

    <Fact>
    Public Sub DBVersionCarriesTheRunDate()
        Assert.StartsWith(Format(Date.Today, "dd/MM/yyyy") & " ", all.Run.Rows("20_2.db", "select updatedOn from tbl_DBVersion").Single())
    End Sub

    <Fact>
    Public Sub LogReceivesTheRunFromStartingToEnding()
        Dim log = all.Run.Log()
        Assert.EndsWith(" Starting", log.First())
        Assert.Contains(log, Function(line) line.EndsWith("Preparing db file: 20_2.db"))
        Assert.EndsWith(" Ending", log.Last())
    End Sub

    <Fact>
    Public Sub UnknownOrEmptyProcedureLeavesItsTableWhileOthersFill()
        ' A fresh server on a changed script leaves the shared one untouched: spwo_getBanks is
        ' gone (error 2812), and "where 0" makes spwo_GetActionTypes return no rows.
        Dim script = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        File.WriteAllText(script, File.ReadAllText(ProgramRun.SampleScript) &
            "DELETE FROM procedures WHERE name = 'spwo_getBanks';" &
            "UPDATE procedures SET body = 'select code, name from codes where 0' WHERE name = 'spwo_GetActionTypes';")
        Dim run As New ProgramRun({}, ProgramRun.StartServer(script), "sample_mobile_db", "sa", "secret", "10", "1")
        Assert.Empty(run.Rows("10_1.db", "select * from tbl_Banks"))
        Assert.Empty(run.Rows("10_1.db", "select * from tbl_ActionTypes"))
        Assert.Equal(2, run.Rows("10_1.db", "select * from tbl_Client").Length)
        Assert.Contains(run.Log(), Function(line) line.EndsWith("Could not find stored procedure 'spwo_getBanks'."))
    End Sub

    <Fact>
    Public Sub WrongPasswordIsLoggedAndNoFileIsWritten()
        Dim run As New ProgramRun({}, all.Address, "sample_mobile_db", "sa", "wrong")
        Assert.Empty(run.OutputFiles())
        Assert.Contains(run.Log(), Function(line) line.Contains("Login failed for user 'sa'."))
    End Sub
End Class
