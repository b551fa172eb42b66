Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs KeyboardWedge05 in an AppDomain of its own, so that App's shared constructor runs afresh,
''' and writes its settings in the program's settings folder.
''' </summary>
Public Class ProgramHost
    Implements IDisposable

    Public Shared ReadOnly SettingsFolder As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "NorthernApex", "KeyboardWedge05")
    Public Shared ReadOnly SettingsFile As String = Path.Combine(SettingsFolder, "PelnoNiaService.xml")

    Private ReadOnly mDomain As AppDomain
    ''' <summary>The program's side, inside its AppDomain.</summary>
    Public ReadOnly Program As ProgramProbe

    ''' <summary>
    ''' Empties the settings folder and writes a settings file holding these keys and values, and the
    ''' reader address 127.0.0.1, where the test plays the reader.
    ''' </summary>
    Public Shared Sub WriteSettings(ParamArray keysAndValues() As String)
        If Directory.Exists(SettingsFolder) Then Directory.Delete(SettingsFolder, True)
        Directory.CreateDirectory(SettingsFolder)
        Dim adds As String = "<add key=""Impinj_Reader_Address"" value=""127.0.0.1"" />"
        For i = 0 To keysAndValues.Length - 1 Step 2
            adds &= $"<add key=""{keysAndValues(i)}"" value=""{keysAndValues(i + 1)}"" />"
        Next
        File.WriteAllText(SettingsFile, $"<?xml version=""1.0""?><configuration><AppConfig>{adds}</AppConfig></configuration>")
    End Sub

    Public Sub New()
        Dim setup = AppDomain.CurrentDomain.SetupInformation
        setup.ConfigurationFile = Path.Combine(setup.ApplicationBase, "App.exe.config")
        mDomain = AppDomain.CreateDomain("KeyboardWedge05", Nothing, setup)
        Program = CType(mDomain.CreateInstanceAndUnwrap(GetType(ProgramProbe).Assembly.FullName, GetType(ProgramProbe).FullName), ProgramProbe)
    End Sub

    ''' <summary>Starts the program as App.exe starts: its Main on a thread of its own.</summary>
    Public Shared Function Start() As ProgramHost
        Dim host As New ProgramHost()
        host.Program.RunMain()
        Return host
    End Function

    ''' <summary>Polls until the condition holds or ten seconds pass.</summary>
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim deadline = DateTime.UtcNow.AddSeconds(10)
        Do Until condition()
            If DateTime.UtcNow > deadline Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Program.Running Then
            Program.Click("btnExit")
            WaitFor(Function() Not Program.Running)
        End If
        AppDomain.Unload(mDomain)
    End Sub
End Class

''' <summary>Lives in the program's AppDomain: catches its log and looks at its window.</summary>
Public Class ProgramProbe
    Inherits MarshalByRefObject

    Private ReadOnly mText As New StringWriter()
    Private ReadOnly mLog As TextWriter = TextWriter.Synchronized(mText)
    Private mMain As Thread

    Public Sub New()
        Console.SetError(mLog)
    End Sub

    Public ReadOnly Property Log As String
        Get
            SyncLock mLog
                Return mText.ToString()
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Running As Boolean
        Get
            Return mMain IsNot Nothing AndAlso mMain.IsAlive
        End Get
    End Property

    Public Sub RunMain()
        mMain = New Thread(Sub() AppDomain.CurrentDomain.ExecuteAssembly(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.exe")))
        mMain.SetApartmentState(ApartmentState.STA)
        mMain.Start()
    End Sub

    ''' <summary>Runs App's shared constructor, which loads the settings.</summary>
    Public Sub LoadSettings()
        Dim unused = KeyboardWedge05.App.Configuration
    End Sub

    Private ReadOnly mShown As New Dictionary(Of String, List(Of String))

    ''' <summary>Runs action on the window's thread; from the first call on, records each text that a control shows.</summary>
    Private Function OnForm(Of T)(ByVal action As Func(Of Form, T)) As T
        If Application.OpenForms.Count = 0 Then Return Nothing
        Dim form = Application.OpenForms(0)
        Return CType(form.Invoke(
            Function()
                If mShown.Count = 0 Then
                    For Each control As Control In form.Controls
                        Dim shown As New List(Of String) From {control.Text}
                        mShown(control.Name) = shown
                        AddHandler control.TextChanged, Sub() shown.Add(control.Text)
                    Next
                End If
                Return action(form)
            End Function), T)
    End Function

    ''' <summary>A control's text and back colour, e.g. "Reader: Connected on LimeGreen".</summary>
    Public Function Label(ByVal name As String) As String
        Return OnForm(Function(form) $"{form.Controls(name).Text} on {form.Controls(name).BackColor.Name}")
    End Function

    ''' <summary>The texts a control has shown since the first look at the window, e.g. "State: Ready > State: Scanning".</summary>
    Public Function Shown(ByVal name As String) As String
        Return OnForm(Function(form) String.Join(" > ", mShown(name)))
    End Function

    Public Sub Click(ByVal name As String)
        OnForm(Function(form)
                   CType(form.Controls(name), Button).PerformClick()
                   Return True
               End Function)
    End Sub

    ''' <summary>Opens a window with a text box and waits until it is the active window, where SendKeys types.</summary>
    Public Sub OpenTextWindow()
        Dim window = OnForm(Function(form)
                                Dim textWindow As New Form()
                                textWindow.Controls.Add(New TextBox() With {.Name = "typed", .Dock = DockStyle.Fill})
                                textWindow.Show()
                                textWindow.Activate()
                                Return textWindow
                            End Function)
        Assert.True(ProgramHost.WaitFor(Function() OnForm(Function(form) Form.ActiveForm Is window)))
    End Sub

    Public Function TypedText() As String
        Return OnForm(Function(form) Application.OpenForms(1).Controls("typed").Text)
    End Function
End Class

''' <summary>Plays the reader on 127.0.0.1:5084.</summary>
Public Class FakeReader
    Implements IDisposable

    Private ReadOnly mListener As New TcpListener(IPAddress.Loopback, 5084)
    Private mConnection As TcpClient
    Private mLines As StreamReader

    Public Sub New()
        mListener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        mListener.Start()
    End Sub

    ''' <summary>Waits for the controller to connect.</summary>
    Public Sub Accept()
        Dim pending = mListener.AcceptTcpClientAsync()
        Assert.True(pending.Wait(10000), "The controller did not connect.")
        mConnection = pending.Result
        mConnection.ReceiveTimeout = 10000
        mLines = New StreamReader(mConnection.GetStream())
    End Sub

    Public Function ReadLine() As String
        Return mLines.ReadLine()
    End Function

    ''' <summary>What the controller sends until it closes the connection.</summary>
    Public Function ReadToEnd() As String
        Return mLines.ReadToEnd()
    End Function

    Public Sub Send(ByVal line As String)
        Dim bytes = Text.Encoding.ASCII.GetBytes(line & vbLf)
        mConnection.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mConnection IsNot Nothing Then mConnection.Close()
        mListener.Stop()
    End Sub
End Class
