' Stands in for LLRPControl_New, the reader controller of the maker's NorthernApex library. In place
' of LLRP it speaks plain text lines over TCP to port 5084 of the reader:
'   to the reader:   CONFIG <ReaderMode> <Session> <SearchMode>, ANTENNA <port> <enabled> <txPower_dBm> <rxSens_dBm>,
'                    START, STOP
'   from the reader: one or more EPC hex strings separated by spaces (one batch of reads), or ERROR <text>
' Events are raised on the controller's own thread.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports NorthernApex.Logger
Imports NorthernApex.RFID.EPCglobal

Namespace NorthernApex.RFID.Impinj
    Public Class LLRPControl_New
        Public Enum CtrlState
            Initializing
            Idle
            Running
            Stopped
            Faulted
        End Enum

        Public Enum CtrlEventId
            EnableRead
        End Enum

        Public Class RFIDMode
            Public Enum RFIDModeIdentifier
                MaxThroughput
                HybridMode
                DenseReader_M4
                DenseReader_M8
                MaxMiller
                AutoSet
                AutoSet_Statid
                AutoSet_Static_Fast
                AutoSet_Static_DRM
            End Enum

            Public Enum RFIDSearchMode
                Reader_Selected
                Single_Target
                Dual_Target
                Single_Target_With_Suppression
            End Enum

            Public Enum RFIDSession
                Session0
                Session1
                Session2
                Session3
            End Enum

            Public Property ReaderMode As RFIDModeIdentifier
            Public Property SearchMode As RFIDSearchMode
            Public Property Session As RFIDSession
        End Class

        Public Class TagActivity
            Public ReadOnly Property EPCTag As EPC

            Public Sub New(ByVal epcTag As EPC)
                Me.EPCTag = epcTag
            End Sub
        End Class

        Public Delegate Sub ConnectionStatusChangedDelegate(ByVal isConnected As Boolean)
        Public Delegate Sub StatusChangeDelegate(ByVal sender As Object, ByVal newState As CtrlState)
        Public Delegate Sub TagObservedDelegate(ByVal sender As Object, ByVal tagActivities As ArrayList)

        Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
        Public Event StatusChange As StatusChangeDelegate
        Public Event TagsObserved As TagObservedDelegate

        Const READER_PORT As Integer = 5084
        Const RETRY_MS As Integer = 3000

        Private ReadOnly mAddress As String
        Private mReaderMode As RFIDMode.RFIDModeIdentifier = RFIDMode.RFIDModeIdentifier.AutoSet
        Private mSession As RFIDMode.RFIDSession = RFIDMode.RFIDSession.Session1
        Private mSearchMode As RFIDMode.RFIDSearchMode = RFIDMode.RFIDSearchMode.Dual_Target
        Private ReadOnly mAntennas As New SortedDictionary(Of Integer, String)
        Private ReadOnly mStop As New ManualResetEvent(False)
        Private mEnableRequested As Integer
        Private mThread As Thread
        Private mClient As TcpClient

        Public ReadOnly Property IsConnected As Boolean

        Public Sub New(ByVal address As String)
            mAddress = address
        End Sub

        ''' <summary>Kept for each connect; sent as CONFIG.</summary>
        Public Sub SetRFIDConfig(ByVal readerMode As RFIDMode.RFIDModeIdentifier, ByVal session As RFIDMode.RFIDSession, ByVal searchMode As RFIDMode.RFIDSearchMode)
            mReaderMode = readerMode
            mSession = session
            mSearchMode = searchMode
        End Sub

        Public Sub ClearAntennaConfiguration()
            mAntennas.Clear()
        End Sub

        ''' <summary>Kept for each connect; sent as ANTENNA.</summary>
        Public Sub SetAntennaConfiguration(ByVal port As Integer, ByVal enabled As Boolean, ByVal txPower_dBm As Double, ByVal rxSens_dBm As Double)
            mAntennas(port) = String.Format(CultureInfo.InvariantCulture, "ANTENNA {0} {1} {2} {3}", port, enabled, txPower_dBm, rxSens_dBm)
        End Sub

        ''' <summary>Connects on a thread of its own, and again whenever the reader is absent or lost.</summary>
        Public Sub Start()
            mThread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = "LLRPControl_New"}
            mThread.Start()
        End Sub

        ''' <summary>Asks the reader to start reading; honoured by the controller's thread.</summary>
        Public Sub EnableRead(ByVal eventId As CtrlEventId)
            If eventId = CtrlEventId.EnableRead Then Interlocked.Exchange(mEnableRequested, 1)
        End Sub

        ''' <summary>Sends STOP, closes the connection and waits up to timeoutMs for the thread to end.</summary>
        Public Sub ShutdownWithWait(ByVal timeoutMs As Integer)
            mStop.Set()
            If mThread IsNot Nothing Then mThread.Join(timeoutMs)
        End Sub

        Private Sub Run()
            Do
                mClient = New TcpClient()
                Try
                    mClient.Connect(mAddress, READER_PORT)
                Catch ex As SocketException
                    mClient.Close()
                    If mStop.WaitOne(RETRY_MS) Then Exit Do
                    Continue Do
                End Try

                _IsConnected = True
                RaiseEvent ConnectionStatusChanged(True)
                Try
                    Configure()
                    Converse()
                    Send("STOP")
                Catch ex As IOException
                Catch ex As SocketException
                End Try
                mClient.Close()
                If mStop.WaitOne(0) Then Exit Do

                _IsConnected = False
                RaiseEvent ConnectionStatusChanged(False)
                SetState(CtrlState.Faulted)
                If mStop.WaitOne(RETRY_MS) Then Exit Do
            Loop
            _IsConnected = False
            SetState(CtrlState.Stopped)
        End Sub

        Private Sub Configure()
            Send(String.Format("CONFIG {0} {1} {2}", mReaderMode, mSession, mSearchMode))
            For Each antenna In mAntennas.Values
                Send(antenna)
            Next
            Interlocked.Exchange(mEnableRequested, 0)
            SetState(CtrlState.Idle)
        End Sub

        ''' <summary>Serves the connection until shutdown; throws IOException when it is lost.</summary>
        Private Sub Converse()
            Dim buffer(4095) As Byte
            Dim pending As String = ""
            Do Until mStop.WaitOne(0)
                If Interlocked.Exchange(mEnableRequested, 0) = 1 Then
                    Send("START")
                    SetState(CtrlState.Running)
                End If
                If mClient.Client.Poll(100000, SelectMode.SelectRead) Then
                    Dim count As Integer = mClient.GetStream().Read(buffer, 0, buffer.Length)
                    If count = 0 Then Throw New IOException("The reader closed the connection.")
                    pending &= Encoding.ASCII.GetString(buffer, 0, count)
                    Dim lineEnd As Integer = pending.LastIndexOf(ControlChars.Lf)
                    If lineEnd >= 0 Then
                        For Each line In pending.Substring(0, lineEnd).Split(ControlChars.Lf)
                            OnLine(line.Trim())
                        Next
                        pending = pending.Substring(lineEnd + 1)
                    End If
                End If
            Loop
        End Sub

        Private Sub OnLine(ByVal line As String)
            Dim words() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then Return
            If words(0) = "ERROR" Then
                AppLogger.LogMsg(LogLevel.Err, "Reader fault: {0}", line)
                SetState(CtrlState.Faulted)
                Configure()
                Return
            End If
            Dim activities As New ArrayList()
            For Each epcHex In words
                activities.Add(New TagActivity(New EPC(epcHex)))
            Next
            RaiseEvent TagsObserved(Me, activities)
        End Sub

        Private Sub Send(ByVal line As String)
            Dim bytes() As Byte = Encoding.ASCII.GetBytes(line & ControlChars.Lf)
            mClient.GetStream().Write(bytes, 0, bytes.Length)
        End Sub

        Private Sub SetState(ByVal newState As CtrlState)
            RaiseEvent StatusChange(Me, newState)
        End Sub
    End Class
End Namespace
