' Reads a registry value holding a number of seconds, adds it to a base date to get the time of
' the last update, and reports how many hours ago that was as a plugin status line with
' performance data and a matching exit code. Main parses name=value arguments into the module
' fields, splits the registry paths, starts a timeout timer, reads the value and compares the age
' against warning and critical hour thresholds. An optional second registry value is then compared
' against an equal, greater or less limit, which can only raise the status. Each outcome ends in
' ExitToNagios, which stops the timer, prints the message and ends the process; the timer handler
' and the help, usage and version printers also exit through it.
Imports System.Environment
Imports System.Timers
Imports Microsoft.Win32

Module check_lastUpdate

    Const AUTHOR As String = "Example Software Co"
    Const EMAIL As String = "support@vendor.example"
    Const PROGRAMNAME As String = "check_lastUpdate"
    Const VERSION As String = "1.41"

    ''' <summary>
    ''' Status codes double as the process exit code in ExitToNagios.
    ''' </summary>
    Const OK As Integer = 0
    Const WARNING As Integer = 1
    Const CRITICAL As Integer = 2
    Const UNKNOWN As Integer = 3

    Private _returnCode As Integer = -1
    ''' <summary>
    ''' The setter ignores any value not above the current one, so once CRITICAL is set a later
    ''' assignment of OK leaves it at CRITICAL; starting at -1 lets the first assignment, even OK,
    ''' take effect.
    ''' </summary>
    Private Property ReturnCode As Integer
        Get
            Return _returnCode
        End Get
        Set(value As Integer)
            If value > _returnCode Then _returnCode = value
        End Set
    End Property

    ''' <summary>
    ''' Full paths have the form hive\subkey\...\valueName and come from the path= and and=
    ''' arguments.
    ''' </summary>
    Private fullpath As String = Nothing
    Private andFullpath As String = Nothing
    Private andKey As String = Nothing

    ''' <summary>
    ''' -1 means the limit was not given; Main tests equal, then greater, then less, and applies
    ''' only the first one set.
    ''' </summary>
    Private equals As Integer = -1
    Private less As Integer = -1
    Private greater As Integer = -1

    ''' <summary>
    ''' Replaced in Main by the last segment of the path argument.
    ''' </summary>
    Private key As String = "LastUpdate"
    ''' <summary>
    ''' Nothing here is DateTime.MinValue, which Main treats as "no date given".
    ''' </summary>
    Private lastUpdateDate As DateTime = Nothing

    ''' <summary>
    ''' Age thresholds in hours.
    ''' </summary>
    Private warn As Integer = 24
    Private crit As Integer = 48

    Private debug As Boolean = False

    Private timeout As Integer = 15
    ''' <summary>
    ''' WithEvents lets pluginTimedout handle this timer's Elapsed event.
    ''' </summary>
    Private WithEvents timer As New Timers.Timer()

    Sub Main(args As String())

        Try
            ' Each argument is matched by its lowercase prefix and the text after the first "=" is
            ' converted implicitly to the field's type; a matching argument without "=" throws and
            ' ends as UNKNOWN in the Catch. Version, usage and help exit at once, so arguments
            ' after them are not read.
            For Each Str As String In args
                If Str.ToLower.StartsWith("path") Then fullpath = Str.Split("=")(1)
                If Str.ToLower.StartsWith("and") Then andFullpath = Str.Split("=")(1)
                If Str.ToLower.StartsWith("less") Then less = Str.Split("=")(1)
                If Str.ToLower.StartsWith("equal") Then equals = Str.Split("=")(1)
                If Str.ToLower.StartsWith("greater") Then greater = Str.Split("=")(1)
                If Str.ToLower.StartsWith("warning") Then warn = Str.Split("=")(1)
                If Str.ToLower.StartsWith("critical") Then crit = Str.Split("=")(1)
                If Str.ToLower.StartsWith("date") Then lastUpdateDate = Str.Split("=")(1)
                If Str.ToLower.StartsWith("debug") Then debug = True
                If Str.ToLower.StartsWith("version") Then PrintVersion()
                If Str.ToLower.StartsWith("usage") Then PrintUsage()
                If Str.ToLower.StartsWith("help") Then PrintHelp()
                If Str.ToLower.StartsWith("timeout=") Then timeout = Str.Split("=")(1)
            Next

            ' The default string is converted to a DateTime by Visual Basic's implicit
            ' string-to-date conversion.
            If lastUpdateDate = Nothing Then lastUpdateDate = "01.01.1970"

            Dim sector As String = Nothing
            Dim path As String = Nothing
            If fullpath IsNot Nothing Then
                ' Example: HKEY_LOCAL_MACHINE\SOFTWARE\App\LastUpdate gives sector
                ' HKEY_LOCAL_MACHINE, path SOFTWARE\App and key LastUpdate. With only two segments
                ' the loop does not run and fp(1) is both path and key.
                Dim fp() As String = Split(fullpath, "\")
                sector = fp(0)
                path = fp(1)
                key = fp(fp.GetUpperBound(0))
                For i As Integer = 2 To fp.GetUpperBound(0) - 1
                    path = path + "\" + fp(i)
                Next

            Else
                ' ExitToNagios ends the process, so the code below never runs with sector unset.
                ExitToNagios(UNKNOWN, "UNKNOWN: Please set a registry path.")
            End If

            Dim andSector As String = Nothing
            Dim andPath As String = Nothing
            If andFullpath IsNot Nothing Then
                Dim fp() As String = Split(andFullpath, "\")
                andSector = fp(0)
                andPath = fp(1)
                andKey = fp(fp.GetUpperBound(0))
                For i As Integer = 2 To fp.GetUpperBound(0) - 1
                    andPath = andPath + "\" + fp(i)
                Next
            End If

            If debug Then
                Console.WriteLine("Sector: " + sector)
                Console.WriteLine("Path: " + path)
                Console.WriteLine("Key: " + key)
                Console.WriteLine()
                Console.WriteLine("And Sector: " + andSector)
                Console.WriteLine("And Path: " + andPath)
                Console.WriteLine("And Key: " + andKey)
                Console.WriteLine()
                Console.WriteLine("Less: " & less)
                Console.WriteLine("Greater: " & greater)
                Console.WriteLine("Equals: " & equals)
                Console.WriteLine("Date: " & lastUpdateDate)
                Console.WriteLine("Warning: " & warn)
                Console.WriteLine("Critical: " & crit)
                Console.WriteLine("Timeout: " & timeout)
            End If

            ' Started after parsing, so the timeout covers the registry reads; Interval is in
            ' milliseconds.
            timer.Interval = timeout * 1000
            timer.Enabled = True

            Dim statusMsg As String = "not initialized"
            Dim perfdata As String = "not initialized"

            Dim value
            ' Only these three hives are handled; for any other sector value stays Nothing and the
            ' check below exits with UNKNOWN.
            If sector.ToUpper Like "HKEY_CURRENT_USER" Then
                value = Registry.CurrentUser.OpenSubKey(path).GetValue(key)
            ElseIf sector.ToUpper Like "HKEY_CURRENT_CONFIG" Then
                value = Registry.CurrentConfig.OpenSubKey(path).GetValue(key)
            ElseIf sector.ToUpper Like "HKEY_LOCAL_MACHINE" Then
                value = Registry.LocalMachine.OpenSubKey(path).GetValue(key)
            End If

            If debug Then Console.WriteLine(key + " value: " & CLng(value))

            If value Is Nothing Then ExitToNagios(UNKNOWN, "LastUpdate key not found. Please check Path.")

            Dim currentTimestamp As Long = GetTimestamp(DateTime.UtcNow)
            ' The registry value is read as seconds added to the date's timestamp, both in UTC like
            ' now. Example: date 01.01.1970 and value 1000000 give 1000000; if now is 1082800,
            ' timeDiff is 82800 / 3600 = 23 hours, which is OK under the default warning of 24.
            Dim lastUpdate As Long = GetTimestamp(lastUpdateDate) + CLng(value)
            ' Dividing by 3600 turns seconds into hours as a Double.
            Dim timeDiff As Double = (currentTimestamp - lastUpdate) / 3600

            ' Critical is tested first so an age above both thresholds is critical; both tests are
            ' strictly greater, so an age exactly equal to warn stays OK.
            If timeDiff > crit Then
                ReturnCode = CRITICAL

            ElseIf timeDiff > warn Then
                ReturnCode = WARNING

            Else
                ReturnCode = OK
            End If

            ' Replace forces a decimal point where the culture uses a comma. Example: an age of
            ' 23.456 hours prints "23.5h ago" and perfdata "lastUpdate=23.46;24;48".
            statusMsg = "Last Update was " + Replace(Math.Round(timeDiff, 1).ToString(), ",", ".") + "h ago. (" & GetDateFromTimestamp(lastUpdate) & ")"
            perfdata = "lastUpdate=" + Replace(Math.Round(timeDiff, 2).ToString(), ",", ".") + ";" & warn & ";" & crit

            ' If the second value is not found, the status from the age check stands unchanged.
            If andFullpath IsNot Nothing Then

                Dim andValue = Nothing
                If andSector.ToUpper Like "HKEY_CURRENT_USER" Then
                    andValue = Registry.CurrentUser.OpenSubKey(andPath).GetValue(andKey)
                ElseIf andSector.ToUpper Like "HKEY_CURRENT_CONFIG" Then
                    andValue = Registry.CurrentConfig.OpenSubKey(andPath).GetValue(andKey)
                ElseIf andSector.ToUpper Like "HKEY_LOCAL_MACHINE" Then
                    andValue = Registry.LocalMachine.OpenSubKey(andPath).GetValue(andKey)
                End If

                If Not andValue Is Nothing Then

                    If debug Then Console.WriteLine(andKey + " value: " & CInt(andValue))

                    ' Because of the ReturnCode setter, the OK branches never clear a WARNING or
                    ' CRITICAL from the age check; only a failed comparison raises it.
                    If Not equals = -1 Then
                        If Not equals = CInt(andValue) Then
                            ReturnCode = CRITICAL
                            statusMsg += " - " + andKey + ": " & CInt(andValue) & " is not equals to " & equals
                        Else
                            ReturnCode = OK
                            statusMsg += " - " + andKey + ": " & CInt(andValue) & " is equals to " & equals
                        End If

                    ElseIf Not greater = -1 Then
                        ' Example: greater=5 with a value of 3 gives CRITICAL; a value of 5
                        ' passes, since only a limit above the value fails.
                        If greater > CInt(andValue) Then
                            ReturnCode = CRITICAL
                            statusMsg += " - " + andKey + ": " & CInt(andValue) & " is not greater then " & greater
                        Else
                            ReturnCode = OK
                            statusMsg += " - " + andKey + ": " & CInt(andValue) & " is greater then " & greater
                        End If

                    ElseIf Not less = -1 Then
                        ' Example: less=10 with a value of 12 gives CRITICAL; a value of 10
                        ' passes.
                        If less < CInt(andValue) Then
                            ReturnCode = CRITICAL
                            statusMsg += " - " + andKey + ": " & CInt(andValue) & " is not less then " & less
                        Else
                            ReturnCode = OK
                            statusMsg += " - " + andKey + ": " & CInt(andValue) & " is less then " & less
                        End If

                    End If

                End If
            End If

            ' Status text and perfdata are joined by " | ".
            ExitToNagios(ReturnCode, statusMsg + " | " + perfdata)

        Catch e As Exception
            If debug Then Console.WriteLine("Exception" & e.StackTrace)
            ' Any exception in Main, including a failed conversion or registry read, is reported
            ' as UNKNOWN with the exception's message.
            ExitToNagios(UNKNOWN, "UNKNOWN: Internal Plugin Error. " + e.Message)
        End Try

    End Sub

    Sub ExitToNagios(ByVal returnCode As Integer, ByVal message As String)
        ' The timer is stopped first so it cannot fire while the result is being printed.
        timer.Enabled = False

        If returnCode = OK Then
            Console.WriteLine("LastUpdate OK: " + message & vbNewLine)

        ElseIf returnCode = WARNING Then
            Console.WriteLine("LastUpdate WARNING: " & message & vbNewLine)

        ElseIf returnCode = CRITICAL Then
            Console.WriteLine("LastUpdate CRITICAL: " + message & vbNewLine)

        ElseIf returnCode = UNKNOWN Then
            ' UNKNOWN messages are printed without a prefix because callers put "UNKNOWN:" in the
            ' text themselves; a code outside 0 to 3 prints nothing.
            Console.WriteLine(message & vbNewLine)
        End If

        ' Environment.Exit ends the process, so this method never returns to its caller.
        Environment.Exit(returnCode)
    End Sub

    Sub pluginTimedout(sender As Object, e As EventArgs) Handles timer.Elapsed
        ' Runs on the timer's thread and ends the whole process with UNKNOWN even while Main is
        ' still waiting on a registry read.
        ExitToNagios(UNKNOWN, "UNKNOWN: Plugin terminated. Timeout achieve (" & timeout & " sec)")
    End Sub

    Public Function GetTimestamp(ByVal FromDateTime As DateTime) As Long
        ' Seconds between the given date and 1970-01-01, with no time-zone conversion; Math.Abs
        ' makes earlier dates positive too. Example: 02.01.1970 gives 86400.
        Dim dtDateTime As New DateTime(1970, 1, 1, 0, 0, 0, 0)

        Return (CInt(Math.Abs(FromDateTime.Subtract(dtDateTime).TotalSeconds)))
    End Function

    Public Function GetDateFromTimestamp(ByVal unixTimestamp As Long) As DateTime
        Dim dtDateTime = New DateTime(1970, 1, 1, 0, 0, 0, 0)

        ' Zero returns the epoch as is; other values are added as seconds and converted to local
        ' time for display.
        If unixTimestamp = 0 Then Return dtDateTime

        Dim startDate As New System.TimeSpan(0, 0, unixTimestamp)

        Return dtDateTime.Add(startDate).ToLocalTime

    End Function

    Sub PrintHelp()
        Console.WriteLine()

        Console.WriteLine(PROGRAMNAME + " - " + VERSION)
        Console.WriteLine("Copyright (C) 2018 " + AUTHOR)
        Console.WriteLine("Report Bugs to:" + EMAIL)
        Console.WriteLine()

        Console.WriteLine("check_lastUpdate plugin for Nagios. Monitors the last update of a Service")
        Console.WriteLine()

        Console.WriteLine("Usage:")
        Console.WriteLine("     path     - Full Path in registry (required)")
        Console.WriteLine("     date     - Date of last software update (default=01.01.1970)")
        Console.WriteLine("     and      - An other Regkey to be checked")
        Console.WriteLine("     less     - Value of 2nd Regkey should be less then this value")
        Console.WriteLine("     equal    - Value of 2nd Regkey should be equal to this value")
        Console.WriteLine("     greater  - Value of 2nd Regkey should be greater then this value")
        Console.WriteLine("     warning  - Waring threshold for last update time in houres (default=24)")
        Console.WriteLine("     critical - Critical threshold for last update time in houres (default=48)")
        Console.WriteLine("     timeout  - Seconds before the plugin times out (default = 15)")
        Console.WriteLine("     version  - Plugin version")
        Console.WriteLine("     help     - Show this text")
        Console.WriteLine("     debug    - Print details. NOT for use with nagios")

        ' Exits with UNKNOWN after the help text; the Nothing message prints only an empty line.
        ExitToNagios(UNKNOWN, Nothing)
    End Sub

    Sub PrintUsage()
        Console.WriteLine()
        Console.WriteLine("check_lastUpdate path=<Path registry> date=<tt.mm.yyyy>" + vbNewLine)

        Console.WriteLine("Copyright (C) 2018 " + AUTHOR)
        Console.WriteLine("Report Bugs to:" + EMAIL)

        ' Like PrintHelp, ends the process with UNKNOWN.
        ExitToNagios(UNKNOWN, Nothing)
    End Sub

    Sub PrintVersion()
        Console.WriteLine()
        Console.WriteLine(PROGRAMNAME + " - " + VERSION)
        Console.WriteLine("Copyright (C) 2018 " + AUTHOR)
        Console.WriteLine("Report Bugs to:" + EMAIL)

        ' Like PrintHelp, ends the process with UNKNOWN.
        ExitToNagios(UNKNOWN, Nothing)
    End Sub

End Module
