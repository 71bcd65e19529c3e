''' <summary>
''' Each job of the patch, run by stubs/nas on a stand-in NAS laid by stubs/nas in a new folder.
''' </summary>
Public Class PatchTests
    Implements IDisposable

    ''' <summary>
    ''' Goes four folders up from the test binary's folder to the folder holding stubs/nas and src,
    ''' which the tests use to run the stub and to read the expected page contents.
    ''' </summary>
    Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    Const ADMIN As String = "C:\GarvoFen\NAS\webroot.admin\"
    Shared ReadOnly Pages() As String = {"lib\shares_lib.asp", "lib\users_lib.asp", "lib\groups_lib.asp", "lib\utils_lib.asp",
                                         "translate.asp", "users.asp", "groups.asp", "shares.asp"}
    ''' <summary>
    ''' Cleanup must set each service's Start value to "2", and each service must appear in the
    ''' running folder when the patch starts the services instead of asking for a restart.
    ''' </summary>
    Shared ReadOnly Services() As String = {"w3svc", "msftpsvc", "nasloader"}
    ''' <summary>
    ''' A new GUID gives each test instance its own folder, so no test sees another's NAS; Dispose
    ''' deletes it afterwards.
    ''' </summary>
    ReadOnly Nas As String = Path.Combine(Path.GetTempPath(), "ralvaria-" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Nas) Then Directory.Delete(Nas, True)
    End Sub

    Private Function Stubs(ByVal ParamArray args() As String) As String
        ' Runs stubs/nas with the given arguments, fails the test unless it exits with 0, and
        ' returns its standard output.
        Dim info As New ProcessStartInfo(Path.Combine(Root, "stubs", "nas"))
        For Each a As String In args
            info.ArgumentList.Add(a)
        Next
        info.RedirectStandardOutput = True
        Using p As Process = Process.Start(info)
            ' Standard output is read to the end before WaitForExit, so the child cannot block on
            ' a full output pipe while the test waits for it to exit.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
            Return output
        End Using
    End Function

    ''' <summary>
    ''' The first stub call lays out a NAS at the given version, the optional change then alters it,
    ''' and the second call with only the folder runs the patch, whose output is returned.
    ''' </summary>
    Private Function Patch(ByVal version As String, Optional ByVal change As Action = Nothing) As String
        Stubs(Nas, version)
        If change IsNot Nothing Then change()
        Return Stubs(Nas)
    End Function

    Private Function Value(ByVal key As String, ByVal name As String) As String
        Dim values = XElement.Load(InNas("registry/LocalMachine/" & key & "/values.xml"))
        ' SingleOrDefault gives Nothing when no value has the name and throws when two do.
        Return values.Elements("value").Where(Function(v) v.@name = name).Select(Function(v) v.Value).SingleOrDefault()
    End Function

    Private Function Running() As String()
        Return Directory.GetFiles(InNas("running")).Select(AddressOf Path.GetFileName).ToArray()
    End Function

    ' net start and EDShutdown are started without waiting, so their results may come after the patch exits.
    Private Shared Sub WaitFor(ByVal done As Func(Of Boolean))
        ' Polls every 100 ms for up to 10 seconds; the final Assert checks once more, so a result
        ' that arrives right at the limit still passes.
        Dim timer = Stopwatch.StartNew()
        While Not done() AndAlso timer.Elapsed.TotalSeconds < 10
            Threading.Thread.Sleep(100)
        End While
        Assert.True(done())
    End Sub

    Private Function InNas(ByVal name As String) As String
        Return Path.Combine(Nas, name)
    End Function

    Private Sub AssertCleanedUp()
        For Each s As String In Services
            Assert.Equal("2", Value("system/currentcontrolset/services/" & s, "Start"))
        Next
        ' The expected value is an empty string, so a missing exec value, read as Nothing, fails
        ' this check.
        Assert.Equal("", Value("software/garvofen/nas", "exec"))
        Assert.False(Directory.Exists(InNas("registry/LocalMachine/system/currentcontrolset/services/edupdater")))
    End Sub

    Private Sub AssertServicesStartedWithoutRestart()
        WaitFor(Function() Services.All(Function(s) Running().Contains(s)))
        Assert.False(File.Exists(InNas("restart-requested")))
    End Sub

    Private Sub AssertPagesUntouched()
        For Each page As String In Pages
            ' The stub writes "old <page>" into each page, and Trim ignores trailing whitespace
            ' around that text.
            Assert.Equal("old " & page, File.ReadAllText(InNas(ADMIN & page)).Trim())
            Assert.False(File.Exists(InNas(ADMIN & page & ".old")))
        Next
    End Sub

    <Fact>
    Public Sub PatchesVersion630AndRestarts()
        Dim output = Patch("6.3.0", Sub() File.WriteAllText(InNas(ADMIN & "users.asp.old"), "leftover"))

        For Each page As String In Pages
            Assert.Equal(File.ReadAllText(Path.Combine(Root, "src", page.Replace("lib\", ""))), File.ReadAllText(InNas(ADMIN & page)))
            Assert.Equal("old " & page, File.ReadAllText(InNas(ADMIN & page & ".old")).Trim())
        Next
        Assert.Equal("6.3.1", Value("software/garvofen/nas", "Version"))
        Assert.Equal("16:44:55 PM 18/12/2008", Value("software/garvofen/nas", "modified"))
        AssertCleanedUp()
        WaitFor(Function() File.Exists(InNas("restart-requested")))
        ' After a restart request, no service may have been started.
        Assert.Empty(Running())
        Assert.DoesNotContain("Error", output)
    End Sub

    <Fact>
    Public Sub OtherVersionOnlyStartsTheServices()
        Dim output = Patch("6.2.0")

        Assert.Contains("This update does not apply to this system version!", output)
        AssertPagesUntouched()
        Assert.Equal("6.2.0", Value("software/garvofen/nas", "Version"))
        AssertCleanedUp()
        AssertServicesStartedWithoutRestart()
    End Sub

    <Fact>
    Public Sub MissingPageIsPassedOverAndStillWritten()
        ' A missing page gets no .old backup, but the new copy is still written.
        Patch("6.3.0", Sub() File.Delete(InNas(ADMIN & "translate.asp")))

        Assert.False(File.Exists(InNas(ADMIN & "translate.asp.old")))
        Assert.Equal(File.ReadAllText(Path.Combine(Root, "src", "translate.asp")), File.ReadAllText(InNas(ADMIN & "translate.asp")))
        Assert.Equal("6.3.1", Value("software/garvofen/nas", "Version"))
    End Sub

    <Fact>
    Public Sub FailedStepStopsThePatchAndStartsTheServices()
        Dim output = Patch("6.3.0", Sub() File.Delete(InNas(ADMIN & "lib\")))

        Assert.Contains("Error: ", output)
        ' The patch must stop after the failing step, so the output never reaches Step 3 and the
        ' pages and Version stay as they were.
        Assert.DoesNotContain("Step 3", output)
        AssertPagesUntouched()
        Assert.Equal("6.3.0", Value("software/garvofen/nas", "Version"))
        AssertServicesStartedWithoutRestart()
    End Sub

    <Fact>
    Public Sub FailedCleanUpStillStartsTheServicesAndDeletesTheCommand()
        ' Deleting the edupdater key before the run makes the uninstall step fail.
        Dim output = Patch("6.2.0", Sub() Directory.Delete(InNas("registry/LocalMachine/system/currentcontrolset/services/edupdater"), True))

        Assert.Contains("Error: Failed to uninstall the EDUpdater service!", output)
        AssertServicesStartedWithoutRestart()
        Assert.False(File.Exists(InNas("C:\GarvoFen\NAS.update\RalvaRia.cmd")))
    End Sub

End Class
