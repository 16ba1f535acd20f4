''' <summary>
''' Runs the built check_lastUpdate.exe under mono, as Nagios would, on values written to a key of
''' its own in Mono's HKEY_CURRENT_USER.
''' </summary>
Public Class CheckLastUpdateTests
    Implements IDisposable

    ''' <summary>
    ''' Every test value lives under this one key, so the constructor and Dispose can wipe it as a
    ''' whole without touching other keys.
    ''' </summary>
    Const SUBKEY As String = "Software\check_lastUpdate_tests"
    Const LASTUPDATEPATH As String = "path=HKEY_CURRENT_USER\" + SUBKEY + "\LastUpdate"
    ''' <summary>
    ''' and= names a second value that the program compares with equal=, greater= or less=.
    ''' </summary>
    Const ANDPATH As String = "and=HKEY_CURRENT_USER\" + SUBKEY + "\Count"

    Public Sub New()
        ' xUnit creates a new instance for each test, so every Fact starts with this key gone;
        ' False keeps DeleteSubKeyTree from throwing when the key does not exist.
        Registry.CurrentUser.DeleteSubKeyTree(SUBKEY, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(SUBKEY, False)
    End Sub

    Private Shared Sub SetValue(name As String, value As Integer)
        ' CreateSubKey also opens an existing key, so a test can call SetValue several times to
        ' add or overwrite values.
        Using k = Registry.CurrentUser.CreateSubKey(SUBKEY)
            k.SetValue(name, value)
        End Using
    End Sub

    ' The seconds after the given date, counted in UTC, that the program reads as the given hours ago.
    Private Shared Function SecondsFor(hoursAgo As Double, Optional since As Date = #1/1/1970#) As Integer
        ' The result is the elapsed seconds since the given date, minus hoursAgo * 3600. For 10.5
        ' that subtracts 37800, and CInt rounds to the nearest second, so the program sees an age
        ' of about 10.5h. CInt throws once the count passes Integer.MaxValue.
        Return CInt((Date.UtcNow - since).TotalSeconds - hoursAgo * 3600)
    End Function

    Private Shared Function Run(ByRef output As String, ParamArray args() As String) As Integer
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "check_lastUpdate.exe")
        ' Each argument is wrapped in double quotes so backslashes and spaces reach the program
        ' intact. With no arguments the line still ends in an empty quoted pair.
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ """ & String.Join(""" """, args) & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        ' The program parses date= in the current culture, as on the German systems it names.
        psi.EnvironmentVariables("LANG") = "de_DE.UTF-8"
        ' A zone whose offset from UTC is neither 0 nor 2 hours, so the age can't depend on either.
        psi.EnvironmentVariables("TZ") = "America/New_York"
        Using p = Process.Start(psi)
            ' Reading all output before WaitForExit keeps the child from blocking on a full pipe.
            output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' The tests expect Nagios exit codes: 0 OK, 1 WARNING, 2 CRITICAL, 3 UNKNOWN.
            Return p.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub AgeCheck_ReportsStatusAndPerfdata()
        Dim out As String = Nothing
        SetValue("LastUpdate", SecondsFor(10.5))
        ' With no thresholds given, the perfdata shows the defaults 24 and 48, so 10.5h is OK.
        Assert.Equal(0, Run(out, LASTUPDATEPATH))
        Assert.StartsWith("LastUpdate OK: Last Update was 10.5h ago.", out)
        Assert.Contains(" | lastUpdate=10.5;24;48", out)

        ' 10.5 lies above warning 5 but below critical 20.
        Assert.Equal(1, Run(out, LASTUPDATEPATH, "warning=5", "critical=20"))
        Assert.StartsWith("LastUpdate WARNING: Last Update was 10.5h ago.", out)
        Assert.Contains(" | lastUpdate=10.5;5;20", out)

        SetValue("LastUpdate", SecondsFor(50))
        ' 50 exceeds the default critical of 48.
        Assert.Equal(2, Run(out, LASTUPDATEPATH))
        Assert.StartsWith("LastUpdate CRITICAL: Last Update was 50h ago.", out)
    End Sub

    <Fact>
    Public Sub DateArgument_CountsValueAsSecondsAfterIt()
        Dim out As String = Nothing
        ' VB date literals are month/day, so this date matches date=02.01.2000 only if the program
        ' reads that string day first.
        SetValue("LastUpdate", SecondsFor(10.5, #1/2/2000#))
        Assert.Equal(0, Run(out, LASTUPDATEPATH, "date=02.01.2000"))
        Assert.StartsWith("LastUpdate OK: Last Update was 10.5h ago.", out)
    End Sub

    <Fact>
    Public Sub SecondValue_ComparesWithTheTarget()
        Dim out As String = Nothing
        SetValue("LastUpdate", SecondsFor(10.5))
        SetValue("Count", 5)
        ' Each tuple holds the extra arguments, the expected exit code and the expected comparison
        ' text. In the last case, the exit code 0 and the text come from equal=5, although
        ' greater=6 and less=3 fail when used alone.
        Dim cases = {
            ({"equal=5"}, 0, "Count: 5 is equals to 5"),
            ({"equal=6"}, 2, "Count: 5 is not equals to 6"),
            ({"greater=3"}, 0, "Count: 5 is greater then 3"),
            ({"greater=6"}, 2, "Count: 5 is not greater then 6"),
            ({"less=6"}, 0, "Count: 5 is less then 6"),
            ({"less=3"}, 2, "Count: 5 is not less then 3"),
            ({"equal=5", "greater=6", "less=3"}, 0, "Count: 5 is equals to 5")}
        For Each c In cases
            Assert.Equal(c.Item2, Run(out, {LASTUPDATEPATH, ANDPATH}.Concat(c.Item1).ToArray()))
            Assert.Contains("Last Update was 10.5h ago. (", out)
            ' The comparison text is expected after the age sentence and before the perfdata.
            Assert.Contains(") - " & c.Item3 & " | lastUpdate=10.5;24;48", out)
        Next
    End Sub

    <Fact>
    Public Sub SecondValue_NeverLowersTheAgeStatus()
        Dim out As String = Nothing
        SetValue("LastUpdate", SecondsFor(30))
        SetValue("Count", 5)
        ' 30h is a WARNING under the defaults, and a passing comparison keeps the exit code at 1
        ' rather than 0.
        Assert.Equal(1, Run(out, LASTUPDATEPATH, ANDPATH, "equal=5"))
        Assert.Contains("is equals to 5", out)

        ' A missing second value with a failing equal=6 still gives 1, and its name does not
        ' appear in the output.
        Assert.Equal(1, Run(out, LASTUPDATEPATH, "and=HKEY_CURRENT_USER\" + SUBKEY + "\Missing", "equal=6"))
        Assert.DoesNotContain("Missing", out)
    End Sub

    <Fact>
    Public Sub Unknown_OnMissingPathValueOrBadArgument()
        Dim out As String = Nothing
        SetValue("LastUpdate", SecondsFor(10.5))
        Assert.Equal(3, Run(out))
        Assert.StartsWith("UNKNOWN: Please set a registry path.", out)

        ' A missing value gets its own message but still exits 3.
        Assert.Equal(3, Run(out, "path=HKEY_CURRENT_USER\" + SUBKEY + "\Missing"))
        Assert.StartsWith("LastUpdate key not found. Please check Path.", out)

        ' A missing intermediate key, a non-numeric threshold and timeout=0 each end in the
        ' generic error text.
        For Each args In {({"path=HKEY_CURRENT_USER\" + SUBKEY + "\Missing\LastUpdate"}),
                          ({LASTUPDATEPATH, "warning=abc"}),
                          ({LASTUPDATEPATH, "timeout=0"})}
            Assert.Equal(3, Run(out, args))
            Assert.StartsWith("UNKNOWN: Internal Plugin Error. ", out)
        Next
    End Sub

    <Fact>
    Public Sub VersionUsageAndHelp_PrintTextAndExitUnknown()
        Dim out As String = Nothing
        ' version prints its text and no age line, even though a valid path is given.
        Assert.Equal(3, Run(out, "version", LASTUPDATEPATH))
        Assert.Contains("check_lastUpdate - 1.41", out)
        Assert.DoesNotContain("Last Update", out)

        Assert.Equal(3, Run(out, "usage"))
        Assert.Contains("check_lastUpdate path=<Path registry> date=<tt.mm.yyyy>", out)

        Assert.Equal(3, Run(out, "help"))
        Assert.Contains("path     - Full Path in registry (required)", out)
        Assert.Contains("debug    - Print details. NOT for use with nagios", out)
    End Sub

    <Fact>
    Public Sub Debug_PrintsParsedArgumentsBeforeTheResult()
        Dim out As String = Nothing
        SetValue("LastUpdate", SecondsFor(10.5))
        Assert.Equal(1, Run(out, LASTUPDATEPATH, "warning=5", "critical=20", "debug"))
        Dim result = out.IndexOf("LastUpdate WARNING:")
        For Each line In {"Sector: HKEY_CURRENT_USER", "Path: " + SUBKEY, "Key: LastUpdate", "Warning: 5", "Critical: 20"}
            ' InRange fails both when a debug line comes after the result and when the line is
            ' missing, because IndexOf then returns -1.
            Assert.InRange(out.IndexOf(line), 0, result)
        Next
    End Sub

End Class
