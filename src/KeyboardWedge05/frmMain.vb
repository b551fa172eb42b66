' Turns the form into an RFID keyboard wedge. On load it builds an LLRP reader from configuration,
' attaches three event handlers and starts the reader. Reader events arrive off the UI thread, so
' each handler re-posts itself to the form with BeginInvoke before touching labels or state. Each
' observed tag is passed to a TagManager, and only tags it reports as New have their numeric value
' typed into the focused window. In debug mode the load step and every handler return at once, so
' no reader is created and nothing is typed.
Imports NorthernApex
Imports Westwind.Utilities
Imports NorthernApex.Logger
Imports NorthernApex.RFID.EPCglobal
Imports NorthernApex.RFID.Impinj
Imports NorthernApex.GalaxyTrack.TagStructure

Namespace KeyboardWedge05
Public Class frmMain
    ''' <summary>
    ''' Shared array of tag managers; this form uses only element 0, which decides whether a read
    ''' counts as a new tag.
    ''' </summary>
    Protected Shared mTagMgrs() As TagManager

    Dim mReader As LLRPControl_New
    Protected ReaderIsConnected As Boolean = False
    ''' <summary>
    ''' Becomes True on the first successful connection and is never reset, so later disconnects can
    ''' be told apart from never having connected.
    ''' </summary>
    Protected ReaderWasConnected As Boolean
    ''' <summary>
    ''' Last state reported by the reader, recorded by Handle_Reader_Status_Changed.
    ''' </summary>
    Protected ReaderCtrlState As LLRPControl_New.CtrlState = LLRPControl_New.CtrlState.Initializing

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles Me.Load

        If App.IsDebugMode Then
            Return
        End If

        ' ReDim with an upper bound of 1 gives two slots, indices 0 and 1; only slot 0 is filled
        ' here.
        ReDim mTagMgrs(1)
        mTagMgrs(0) = New TagManager(0, 30000, 15000, 7500)

        'Instantiate Reader
        mReader = New LLRPControl_New(App.Configuration.Impinj_Reader_Address)
        Dim RFIDMode As New LLRPControl_New.RFIDMode()

        ' Maps the configured text to a reader mode by exact string match; an empty, missing or
        ' unrecognised value falls back to AutoSet.
        Select Case App.Configuration.RFID_ReaderMode
            Case "MaxThroughput"
                RFIDMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.MaxThroughput

            Case "HybridMode"
                RFIDMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.HybridMode

            Case "DenseReader_M4"
                RFIDMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.DenseReader_M4

            Case "DenseReader_M8"
                RFIDMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.DenseReader_M8

            Case "MaxMiller"
                RFIDMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.MaxMiller

            Case "AutoSet"
                RFIDMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.AutoSet

            Case "AutoSet_Statid"
                RFIDMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.AutoSet_Statid

            Case "AutoSet_Static_Fast"
                RFIDMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.AutoSet_Static_Fast

            Case "AutoSet_Static_DRM"
                RFIDMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.AutoSet_Static_DRM

            Case Else
                RFIDMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.AutoSet

        End Select

        ' Unrecognised search modes fall back to Single_Target.
        Select Case App.Configuration.RFID_SearchMode
            Case "Reader_Selected"
                RFIDMode.SearchMode = LLRPControl_New.RFIDMode.RFIDSearchMode.Reader_Selected
            Case "Single_Target"
                RFIDMode.SearchMode = LLRPControl_New.RFIDMode.RFIDSearchMode.Single_Target
            Case "Dual_Target"
                RFIDMode.SearchMode = LLRPControl_New.RFIDMode.RFIDSearchMode.Dual_Target
            Case "Single_Target_With_Suppression"
                RFIDMode.SearchMode = LLRPControl_New.RFIDMode.RFIDSearchMode.Single_Target_With_Suppression
            Case Else
                RFIDMode.SearchMode = LLRPControl_New.RFIDMode.RFIDSearchMode.Single_Target
        End Select

        ' Unrecognised sessions fall back to Session1.
        Select Case App.Configuration.RFID_Session
            Case "Session0"
                RFIDMode.Session = LLRPControl_New.RFIDMode.RFIDSession.Session0
            Case "Session1"
                RFIDMode.Session = LLRPControl_New.RFIDMode.RFIDSession.Session1
            Case "Session2"
                RFIDMode.Session = LLRPControl_New.RFIDMode.RFIDSession.Session2
            Case "Session3"
                RFIDMode.Session = LLRPControl_New.RFIDMode.RFIDSession.Session3
            Case Else
                RFIDMode.Session = LLRPControl_New.RFIDMode.RFIDSession.Session1
        End Select

        ' Mode, session and search mode are given to the reader here, before Start is called at
        ' the end of this method.
        mReader.SetRFIDConfig(RFIDMode.ReaderMode, RFIDMode.Session, RFIDMode.SearchMode)
        mReader.ClearAntennaConfiguration()
        ' The configured sensitivity is already in dBm, e.g. -70, and is passed on as it is.
        ' Clearing first leaves antenna 1 as the only one set by this code.
        mReader.SetAntennaConfiguration(1, True, App.Configuration.Ant1TxPower_dBm, App.Configuration.Ant1RxSens_dBm)

        ' Handlers are attached before Start so that events raised as soon as the reader starts
        ' still reach this form.
        AddHandler mReader.ConnectionStatusChanged, AddressOf Handle_Reader_Connection_Status_Changed
        AddHandler mReader.StatusChange, AddressOf Handle_Reader_Status_Changed
        AddHandler mReader.TagsObserved, AddressOf Handle_Reader_Tags_Observed
        mReader.Start()

    End Sub

    ''' <summary>
    ''' Stops the reader, giving ShutdownWithWait a wait value of 2000, then detaches the handlers
    ''' so no further events are posted to the closing form.
    ''' </summary>
    Private Sub FormClosing_Handler(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try

            'ShutDown Reader
            mReader.ShutdownWithWait(2000)

            'Remove Handlers
            RemoveHandler mReader.ConnectionStatusChanged, AddressOf Handle_Reader_Connection_Status_Changed
            RemoveHandler mReader.StatusChange, AddressOf Handle_Reader_Status_Changed
            RemoveHandler mReader.TagsObserved, AddressOf Handle_Reader_Tags_Observed

            'Release Readers
            mTagMgrs = Nothing

        Catch ex As Exception
            ' Any exception is swallowed so the form still closes.
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Called by the reader with the new connection state and mirrors it on lblReaderStatus.
    ''' </summary>
    Private Sub Handle_Reader_Connection_Status_Changed(ByVal isConnected As Boolean)

        If App.IsDebugMode Then
            Return
        End If

        Try

            ' On a reader thread the call is queued to the UI thread with the same argument, and
            ' that second call takes the Else branch.
            If Me.InvokeRequired Then
                Me.BeginInvoke(New LLRPControl_New.ConnectionStatusChangedDelegate(AddressOf Handle_Reader_Connection_Status_Changed), isConnected)
            Else
                ReaderIsConnected = isConnected
                AppLogger.LogMsg(LogLevel.Diagnostic, "ReaderIsConnected: {0}", ReaderIsConnected.ToString)

                If isConnected Then
                    ' The label's Tag holds a format string whose {0} receives "Connected" or
                    ' "Disconnected".
                    Me.lblReaderStatus.Text = System.String.Format(Me.lblReaderStatus.Tag.ToString(), "Connected")
                    Me.lblReaderStatus.BackColor = System.Drawing.Color.LimeGreen
                    Me.lblReaderStatus.ForeColor = System.Drawing.Color.Black
                    ReaderWasConnected = True
                Else
                    Me.lblReaderStatus.Text = System.String.Format(Me.lblReaderStatus.Tag.ToString(), "Disconnected")
                    Me.lblReaderStatus.BackColor = System.Drawing.Color.Red
                    Me.lblReaderStatus.ForeColor = System.Drawing.Color.White
                    ' Only a drop after an earlier connection is logged as ReaderWasConnected.
                    If ReaderWasConnected Then
                        AppLogger.LogMsg(LogLevel.Diagnostic, "ReaderWasConnected: {0}", ReaderWasConnected.ToString)
                    End If
                End If

            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Err, "Handle_Reader_Status_Changed: {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Updates lblReaderState from the reader's control state and restarts reading whenever the
    ''' reader becomes idle.
    ''' </summary>
    Private Sub Handle_Reader_Status_Changed(ByVal sender As Object, ByVal newState As LLRPControl_New.CtrlState)

        If App.IsDebugMode Then
            Return
        End If

        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New LLRPControl_New.StatusChangeDelegate(AddressOf Handle_Reader_Status_Changed), sender, newState)
            Else
                Dim connected As Boolean = mReader.IsConnected
                ReaderCtrlState = newState

                ' States reported while the reader is not connected are recorded in
                ' ReaderCtrlState but leave the label unchanged.
                If connected Then
                    Select Case newState
                        Case LLRPControl_New.CtrlState.Idle
                            Me.lblReaderState.Text = System.String.Format(Me.lblReaderState.Tag.ToString(), "Ready")
                            Me.lblReaderState.BackColor = System.Drawing.Color.LimeGreen
                            Me.lblReaderState.ForeColor = System.Drawing.Color.Black
                            ' Each return to Idle while connected re-enables reading, so the
                            ' reader goes back to scanning without user action.
                            If mReader.IsConnected Then mReader.EnableRead(LLRPControl_New.CtrlEventId.EnableRead)
                        Case LLRPControl_New.CtrlState.Running
                            Me.lblReaderState.Text = System.String.Format(Me.lblReaderState.Tag.ToString(), "Scanning")
                            Me.lblReaderState.BackColor = System.Drawing.Color.DarkGreen
                            Me.lblReaderState.ForeColor = System.Drawing.Color.Black
                        ' Stopped and Faulted are both shown to the user as Disconnected.
                        Case LLRPControl_New.CtrlState.Stopped,
                             LLRPControl_New.CtrlState.Faulted

                            Me.lblReaderState.Text = System.String.Format(Me.lblReaderState.Tag.ToString(), "Disconnected")
                            Me.lblReaderState.BackColor = System.Drawing.Color.Red
                            Me.lblReaderState.ForeColor = System.Drawing.Color.White
                            AppLogger.LogMsg(LogLevel.Diagnostic, "Reader Disconnected")

                        Case Else
                            ' other states, do nothing
                    End Select
                End If

            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Err, "Handle_Reader_Status_Changed: {0}", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Receives a batch of tag reads and types the value of each tag that the tag manager reports
    ''' as new.
    ''' </summary>
    Private Sub Handle_Reader_Tags_Observed(ByVal sender As Object, ByVal tagActivities As System.Collections.ArrayList)
        If App.IsDebugMode Then
            Return
        End If

        If Me.InvokeRequired Then
            Me.BeginInvoke(New LLRPControl_New.TagObservedDelegate(AddressOf Handle_Reader_Tags_Observed), sender, tagActivities)
        Else
            'Loop through the tags that we received.
            Try
                For Each tagActivity As LLRPControl_New.TagActivity In tagActivities

                    Dim tagStatus As TagManager.TagStatus = TagManager.TagStatus.New
                    ' TryConvertTagHexToTag96 can return Nothing; such a tag is still added to the
                    ' manager and typed as "Unknown".
                    Dim Tag As Tag96 = Tag96.TryConvertTagHexToTag96(tagActivity.EPCTag.GetHexStringFull)

                    ' The full EPC hex string is the key passed to the manager, and any status
                    ' other than New skips typing. A tag already known to the manager is therefore
                    ' not typed again.
                    tagStatus = mTagMgrs(0).AddTag(tagActivity.EPCTag.GetHexStringFull())

                    If tagStatus = TagManager.TagStatus.New Then

                        Dim tagValue As String
                        If Not Tag Is Nothing Then
                            ' The Tag96 numeric value is typed in decimal; for example, a TagValue
                            ' of 12345 is sent as the keystrokes "12345".
                            Dim ID As Long = Tag.TagValue
                            tagValue = ID.ToString

                        Else
                            ' Tag is null
                            tagValue = "Unknown"
                        End If

                        ' SendKeys types into whichever window has focus. Digits and "Unknown"
                        ' contain none of the characters SendKeys treats as special.
                        SendKeys.Send(tagValue)
                        lblValue.Text = tagValue

                    End If

                Next
            Catch ex As Exception
                ' An exception ends processing of the rest of this batch; it is logged at
                ' Diagnostic level rather than as an error.
                AppLogger.LogMsg(LogLevel.Diagnostic, "Handle Tags: {0}", ex.ToString)
            End Try

        End If
    End Sub


    ''' <summary>
    ''' Closing the form runs FormClosing_Handler, which shuts the reader down.
    ''' </summary>
    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

End Class
End Namespace
