Imports ProgramHost

''' <summary>Jobs of the settings file, the Exit button and logging.</summary>
Public Class SettingsTests
    <Fact>
    Public Sub FirstStartWritesTheDefaultsAndTheNextStartReadsAnEditBack()
        ' The reader address is the one setting given.
        WriteSettings()
        Using reader As New FakeReader(), host = Start()
            reader.Accept()
            Assert.Equal("CONFIG AutoSet Session1 Dual_Target", reader.ReadLine())
            Assert.True(WaitFor(Function() host.Program.Label("lblReaderStatus") = "Reader: Connected on LimeGreen"))
        End Using
        ' The file is read after both Usings end, when Dispose has clicked Exit and waited for
        ' Main to end. Settings that were not given must by then be present with their default
        ' values.
        Dim settings = File.ReadAllText(SettingsFile)
        Assert.Contains("<add key=""RFID_ReaderMode"" value=""AutoSet"" />", settings)
        Assert.Contains("<add key=""HostServerPort"" value=""14221"" />", settings)
        Assert.Contains("<add key=""Ant1RxSens_dBm"" value=""-70"" />", settings)
        Assert.Contains("<add key=""TransferScanTimeout_sec"" value=""60"" />", settings)

        ' Only the reader mode changes, and the next start must send it in CONFIG.
        File.WriteAllText(SettingsFile, settings.Replace("value=""AutoSet""", "value=""MaxThroughput"""))
        Using reader As New FakeReader(), host = Start()
            reader.Accept()
            Assert.Equal("CONFIG MaxThroughput Session1 Dual_Target", reader.ReadLine())
        End Using
    End Sub

    <Fact>
    Public Sub ASettingsFileThatCannotBeParsedIsMovedAsideAndTheDefaultsWritten()
        WriteSettings("HostServerPort", "abc")
        ' Only App's shared constructor runs: the window would point the reader at the default address.
        Using host As New ProgramHost()
            host.Program.LoadSettings()
            ' AppLogger turns each line break into a space, so the exception text stays on one
            ' line, where ".*" can match it.
            Assert.Matches("CRITICAL The Application Config was Corrupt! \(System.FormatException: .*\) It was deleted", host.Program.Log)
        End Using
        ' Single holds because WriteSettings emptied the folder. The name is "KW05_" followed by
        ' the time in the format yyyyMMdd_HHmmss_fff.
        Dim movedAside = Directory.GetFiles(SettingsFolder, "KW05_*").Single()
        Assert.Matches("/KW05_\d{8}_\d{6}_\d{3}$", movedAside)
        Assert.Contains("value=""abc""", File.ReadAllText(movedAside))
        ' After the broken file is moved aside, defaults are written in its place.
        Assert.Contains("<add key=""HostServerPort"" value=""14221"" />", File.ReadAllText(SettingsFile))
    End Sub

    <Fact>
    Public Sub ExitClosesTheWindowAndShutsTheReaderDown()
        WriteSettings()
        Using reader As New FakeReader(), host = Start()
            reader.Accept()
            Assert.True(WaitFor(Function() host.Program.Label("lblReaderState") = "State: Scanning on DarkGreen"))
            host.Program.Click("btnExit")
            Assert.True(WaitFor(Function() Not host.Program.Running))
            ' Exit shuts the controller down. Its loop ends, it sends STOP and closes the socket,
            ' which lets ReadToEnd return.
            Assert.EndsWith("START" & vbLf & "STOP" & vbLf, reader.ReadToEnd())
        End Using
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub VerboseLoggingDecidesWhetherDiagnosticMessagesShow(ByVal verbose As Boolean)
        WriteSettings("VerboseLoggingEnabled", verbose.ToString())
        Using reader As New FakeReader(), host = Start()
            reader.Accept()
            Assert.True(WaitFor(Function() host.Program.Label("lblReaderStatus") = "Reader: Connected on LimeGreen"))
            ' An Err message is written whatever the setting. The controller raises
            ' ConnectionStatusChanged(True) on its own thread before it reads any line, so a
            ' Diagnostic written while handling that event comes before this fault's message.
            reader.Send("ERROR antenna")
            Assert.True(WaitFor(Function() host.Program.Log.Contains(" Err Reader fault: ERROR antenna")))
            Assert.Equal(verbose, host.Program.Log.Contains(" Diagnostic ReaderIsConnected: True"))
        End Using
    End Sub
End Class
