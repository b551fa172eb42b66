Imports System.Threading
Imports ProgramHost

''' <summary>Jobs of the reader and its tags, with the test playing the reader.</summary>
Public Class ReaderTests
    <Fact>
    Public Sub ConnectsOnceTheReaderListensAndSendsTheConfiguration()
        WriteSettings("RFID_ReaderMode", "NoSuchMode", "RFID_Session", "Session2",
                      "RFID_SearchMode", "Single_Target", "Ant1TxPower_dBm", "25.5", "Ant1RxSens_dBm", "-60")
        Using host = Start()
            Assert.True(WaitFor(Function() host.Program.Label("lblReaderStatus") IsNot Nothing))
            ' No reader listens yet, so every connect attempt fails and is retried every 3000 ms;
            ' after a second the label must still read Disconnected.
            Thread.Sleep(1000)
            Assert.Equal("Reader: Disconnected on Red", host.Program.Label("lblReaderStatus"))
            ' The listener opens only now, so the controller's next retry, within 3000 ms,
            ' connects; Accept allows 10 s.
            Using reader As New FakeReader()
                reader.Accept()
                Assert.Equal("CONFIG AutoSet Session2 Single_Target", reader.ReadLine())
                ' Antenna 1 comes out as "ANTENNA 1 True 25.5 -60" because the controller formats
                ' port, enabled flag and powers with the invariant culture.
                Assert.Equal("ANTENNA 1 True 25.5 -60", reader.ReadLine())
                Assert.True(WaitFor(Function() host.Program.Label("lblReaderStatus") = "Reader: Connected on LimeGreen"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ReadingStartsByItselfAndAgainAfterAFault()
        WriteSettings()
        Using host = Start()
            Assert.True(WaitFor(Function() host.Program.Label("lblReaderState") = "State: Disconnected on Red"))
            Using reader As New FakeReader()
                reader.Accept()
                ' The reader sends CONFIG, then one ANTENNA line, then START. No one presses a
                ' button, so the program itself asks to read once the controller is Idle. A
                ' request made before Configure is cleared by Configure.
                Assert.Equal("START", {reader.ReadLine(), reader.ReadLine(), reader.ReadLine()}.Last())
                Assert.True(WaitFor(Function() host.Program.Label("lblReaderState") = "State: Scanning on DarkGreen"))
                ' The controller's Idle and Running states appear as Ready and Scanning.
                Assert.Equal("State: Disconnected > State: Ready > State: Scanning", host.Program.Shown("lblReaderState"))

                ' An ERROR line makes the controller log, report Faulted and configure again on
                ' the same connection. The program must ask to read again, so the third line is
                ' START once more.
                reader.Send("ERROR antenna")
                Assert.Equal("START", {reader.ReadLine(), reader.ReadLine(), reader.ReadLine()}.Last())
                Assert.True(WaitFor(Function() host.Program.Shown("lblReaderState").EndsWith(
                    "Scanning > State: Disconnected > State: Ready > State: Scanning")))
                ' The socket stays open through the fault, so no disconnect is raised.
                Assert.Equal("Reader: Connected on LimeGreen", host.Program.Label("lblReaderStatus"))
            End Using
            ' Disposing the reader closes the socket, and the controller's read of 0 bytes ends
            ' the connection.
            Assert.True(WaitFor(Function() host.Program.Label("lblReaderStatus") = "Reader: Disconnected on Red"))
        End Using
    End Sub

    <Fact>
    Public Sub TypesTheNumberOfEachNewTagOnce()
        WriteSettings()
        ' The reader listens before the program starts, so the first connect attempt succeeds.
        Using reader As New FakeReader(), host = Start()
            reader.Accept()
            Assert.True(WaitFor(Function() host.Program.Label("lblReaderState") = "State: Scanning on DarkGreen"))
            ' The text window must be active first, because SendKeys types into the active window.
            host.Program.OpenTextWindow()

            ' Two EPCs on one line form one batch. The value is the last 16 hex digits: 0x3039 is
            ' 12345 and 0x1C8 is 456. The numbers are typed with nothing between them.
            reader.Send("000000000000000000003039 E200000000000000000001C8")
            Assert.True(WaitFor(Function() host.Program.TypedText() = "12345456"))
            Assert.Equal("--- > 12345 > 456", host.Program.Shown("lblValue"))

            ' The first tag is still held, so it counts as Existing and is not typed again. The
            ' second has only 22 hex digits, so Tag96 gives Nothing and "Unknown" is typed.
            reader.Send("000000000000000000003039 E2000000000000000000")
            Assert.True(WaitFor(Function() host.Program.TypedText() = "12345456Unknown"))
            Assert.Equal("--- > 12345 > 456 > Unknown", host.Program.Shown("lblValue"))
        End Using
    End Sub
End Class
