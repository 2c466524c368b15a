Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports X10Interfaces
Imports Xunit

''' <summary>
''' Each test loads the plug-in as the host does, defines actions and events through CatchAddinfo,
''' answering its InputBox prompts, and runs them through ExecuteAction. UDP traffic stays on this
''' machine: the README runs the tests in a network namespace of their own.
''' </summary>
Public Class BroadcastTests
    Implements IHost, IDisposable

    ''' <summary>
    ''' Both sides of the traffic use this port. While an action has the plug-in listening on it, a
    ''' test must not bind a Receiver to it too.
    ''' </summary>
    Private Const Port As Integer = 8000
    ''' <summary>An answer that accepts the value that the prompt offers.</summary>
    Private Const Offered As String = "(offered)"
    ''' <summary>
    ''' xUnit makes a new class instance for each test, so each test gets its own plug-in. The
    ''' constructor loads it and Dispose unloads it.
    ''' </summary>
    Private ReadOnly Plugin As New clsBroadcast
    ''' <summary>
    ''' EventRaised can be called from the plug-in's listener thread. The blocking collection lets
    ''' the test thread wait for those events with a timeout.
    ''' </summary>
    Private ReadOnly Raised As New BlockingCollection(Of StrucEvent)
    ''' <summary>
    ''' Everything written to the console collects here, including Info.Show lines such as "Fehler:
    ''' ...". Tests can then search that text.
    ''' </summary>
    Private ReadOnly Shown As New StringWriter
    Private Shared ReadOnly Text8 As Text.Encoding = Text.Encoding.UTF8

    Public Sub New()
        ' Console.SetOut is process-wide and writes may come from other threads, so the writer is
        ' wrapped to serialize them.
        Console.SetOut(TextWriter.Synchronized(Shown))
        Plugin.LoadPlugin(Me)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The listener thread keeps the test run alive until the plug-in is unloaded.
        Plugin.UnloadPlugin()
    End Sub

    Public Sub EventRaised(ByVal TheEvent As StrucEvent) Implements IHost.EventRaised
        Raised.Add(TheEvent)
    End Sub

    ''' <summary>Answers the InputBox prompts that open meanwhile in turn; Nothing presses Cancel.</summary>
    Private Shared Function AnswerPrompts(ByVal Answers() As String) As Timer
        ' There is one answer per prompt, taken in the order the prompts open. A Nothing entry
        ' means Cancel.
        Dim Pending As New Queue(Of String)(Answers)
        ' A form that was just clicked may still be listed in OpenForms on the next tick.
        ' Remembering it keeps it from taking a second answer.
        Dim Answered As New List(Of Form)
        ' A Windows Forms timer ticks through the message loop. The modal InputBox runs such a
        ' loop, so ticks fire while CatchAddinfo waits on the prompt.
        Dim Ticker As New Timer With {.Interval = 50}
        AddHandler Ticker.Tick,
            Sub()
                ' ToArray takes a snapshot, because clicking a button closes the form and changes
                ' OpenForms during the loop.
                For Each Prompt As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) Not Answered.Contains(f)).ToArray()
                    Answered.Add(Prompt)
                    Dim Answer As String = Pending.Dequeue()
                    If Answer Is Nothing Then
                        Prompt.CancelButton.PerformClick()
                    Else
                        ' Single expects exactly one text box on the prompt. The Offered answer
                        ' leaves its prefilled text untouched.
                        If Answer <> Offered Then Prompt.Controls.OfType(Of TextBox)().Single().Text = Answer
                        Prompt.AcceptButton.PerformClick()
                    End If
                Next
            End Sub
        Ticker.Start()
        ' The caller's Using disposes the timer once CatchAddinfo returns, which stops the ticks.
        Return Ticker
    End Function

    ''' <summary>
    ''' The parameter is ByRef so that what CatchAddinfo fills in reaches the caller's structure.
    ''' </summary>
    Private Function Define(ByRef TheAction As StrucAction, ByVal ParamArray Answers() As String) As Boolean
        Using AnswerPrompts(Answers)
            Return DirectCast(Plugin, IOutput).CatchAddinfo(TheAction, False)
        End Using
    End Function

    Private Function Define(ByRef TheEvent As StrucEvent, ByVal ParamArray Answers() As String) As Boolean
        Using AnswerPrompts(Answers)
            Return DirectCast(Plugin, IInput).CatchAddinfo(TheEvent, False)
        End Using
    End Function

    ''' <summary>Defines action ActionID and runs it with what CatchAddinfo left, as the host does.</summary>
    Private Sub DefineAndRun(ByVal ActionID As Integer, ByVal ParamArray Answers() As String)
        Dim TheAction As New StrucAction With {.ActionID = ActionID}
        Assert.True(Define(TheAction, Answers))
        Plugin.ExecuteAction(TheAction.ActionID, TheAction.AdditionalInformation)
    End Sub

    Private Shared Sub SendDatagram(ByVal Text As String)
        Using Sender As New UdpClient
            Dim Bytes As Byte() = Text8.GetBytes(Text)
            Sender.Send(Bytes, Bytes.Length, New IPEndPoint(IPAddress.Loopback, Port))
        End Using
    End Sub

    ''' <summary>Runs the given actions and returns the first datagram that reaches Port.</summary>
    Private Shared Function Received(ByVal Send As Action) As String
        ' The receiver is bound before Send runs, so a datagram sent during Send waits in its
        ' buffer. With the 5000 ms timeout, Receive throws instead of hanging.
        Using Receiver As New UdpClient(Port)
            Receiver.Client.ReceiveTimeout = 5000
            Send()
            Return Text8.GetString(Receiver.Receive(New IPEndPoint(IPAddress.Any, 0)))
        End Using
    End Function

    Private Function NextEvent() As StrucEvent
        Dim TheEvent As New StrucEvent
        Assert.True(Raised.TryTake(TheEvent, 5000), "no event raised")
        Return TheEvent
    End Function

    <Fact>
    Public Sub ListeningRaisesAnEventForEachDatagram()
        ' Action 0, answered with Port, has the plug-in listen there. The raised event carries
        ' plug-in 23, event 0 and the datagram text.
        DefineAndRun(0, CStr(Port))
        SendDatagram("an")
        Dim TheEvent As StrucEvent = NextEvent()
        Assert.Equal({23, 0}, {TheEvent.PluginID, TheEvent.EventID})
        Assert.Equal("an", TheEvent.AdditionalInformation)

        ' Defining action 0 again on the same port must still deliver the next datagram.
        DefineAndRun(0, CStr(Port))
        SendDatagram("aus")
        Assert.Equal("aus", NextEvent().AdditionalInformation)
    End Sub

    <Fact>
    Public Sub ClosingTheListenerStopsEvents()
        DefineAndRun(0, CStr(Port))
        ' Action 1 asks nothing. After it, a datagram must raise no event within one second.
        DefineAndRun(1)
        SendDatagram("an")
        Assert.False(Raised.TryTake(Nothing, 1000))
    End Sub

    <Fact>
    Public Sub BroadcastReachesThePort()
        ' Action 2 asks for a port, then a message. The "&" and the umlauts must survive the UTF-8
        ' round trip.
        Assert.Equal("Grüße & mehr", Received(Sub() DefineAndRun(2, CStr(Port), "Grüße & mehr")))
    End Sub

    <Fact>
    Public Sub SendToIpReachesThePort()
        ' The IP offered is this machine's, and the message may contain "&".
        Assert.Equal("Grüße & mehr", Received(Sub() DefineAndRun(3, Offered, CStr(Port), "Grüße & mehr")))
    End Sub

    <Theory>
    <InlineData(5, "127.0.0.1")>
    <InlineData(6, "localhost")>
    Public Sub SendToStandardHostReachesTheHostSet(ByVal ActionID As Integer, ByVal Host As String)
        ' Actions 5 and 6 take a port and a host. Action 4 then needs only the message and sends
        ' it to that host.
        DefineAndRun(ActionID, CStr(Port), Host)
        Assert.Equal("Grüße", Received(Sub() DefineAndRun(4, "Grüße")))
    End Sub

    <Fact>
    Public Sub DefiningTheEventKeepsItsText()
        Dim TheEvent As New StrucEvent(23, 0, Nothing)
        ' A bare Nothing would reach the ParamArray as a null array, so an array holding one
        ' Nothing is passed to press Cancel once.
        Assert.False(Define(TheEvent, New String() {Nothing}))
        Assert.True(Define(TheEvent, "an"))
        Assert.Equal("an", TheEvent.AdditionalInformation)
        Assert.Equal("UDPBroadcast empfangen: an", TheEvent.Description)
    End Sub

    <Theory>
    <InlineData(0, "")>
    <InlineData(0, "acht")>
    <InlineData(0, "0")>
    <InlineData(0, "65536")>
    <InlineData(2, "8000", "")>
    <InlineData(3, "")>
    <InlineData(3, "127.0.0.1", "")>
    <InlineData(4, "")>
    <InlineData(6, "8000", "")>
    Public Sub RefusedAnswersLeaveTheActionUnset(ByVal ActionID As Integer, ByVal ParamArray Answers() As String)
        ' Each data row answers until one answer is refused, for example "65536", which lies above
        ' the highest UDP port, 65535. The action's description must stay Nothing.
        Dim TheAction As New StrucAction With {.ActionID = ActionID}
        Assert.False(Define(TheAction, Answers))
        Assert.Null(TheAction.Description)
    End Sub

    <Fact>
    Public Sub SendToStandardHostBeforeOneIsSetShowsAnError()
        DefineAndRun(4, "an")
        ' Info.Show writes the importance, "Fehler" here, then a colon and the text.
        Assert.Contains("Fehler: Konnte nicht senden", Shown.ToString())
    End Sub

    <Fact>
    Public Sub UnloadingFreesTheListeningPort()
        DefineAndRun(0, CStr(Port))
        ' Dispose calls UnloadPlugin again afterwards, so this test also covers a second unload.
        Plugin.UnloadPlugin()
        ' GetActiveUdpListeners lists the UDP endpoints bound on this machine, and Port must no
        ' longer be among them.
        Assert.DoesNotContain(Port, NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveUdpListeners().Select(Function(EndPoint) EndPoint.Port))
    End Sub
End Class
