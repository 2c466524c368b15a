' A plugin that acts as both an output (actions) and an input (events) for a host, and sends and
' receives UTF-8 text over UDP. The action dialog in the first CatchAddinfo packs the user's
' answers into AdditionalInformation strings joined by "&". ExecuteAction later splits those
' strings apart by ActionID. Action 0 binds ConnIn to a port and starts a thread that polls it;
' each text it receives reaches the host as event 0. Every send goes through the single ConnOut,
' which LoadPlugin sets up for broadcast. Action 4 sends to StandardEndPoint, which actions 5 or 6
' must set first; UnloadPlugin stops the listener and closes both sockets.
Imports System.Threading
Imports X10Interfaces
Imports System.Net.Sockets
Imports System.Net

Public Class clsBroadcast
    Implements IOutput, IInput

    ''' <summary>
    ''' Listening socket, Nothing while not listening. It is always created and dropped together
    ''' with IncomingThread, and only that thread reads from it.
    ''' </summary>
    Private ConnIn As UdpClient
    ''' <summary>
    ''' One sending socket shared by actions 2, 3 and 4. It is created only with the instance, so
    ''' after UnloadPlugin sets it to Nothing it is not rebuilt.
    ''' </summary>
    Private ConnOut As New UdpClient
    ''' <summary>
    ''' Receive overwrites this with each sender's address; the sender is not passed on with the
    ''' event.
    ''' </summary>
    Private EndPointIn As New IPEndPoint(IPAddress.Any, 0)
    Private InputHost As IHost
    Private IncomingThread As Thread
    ''' <summary>
    ''' True once an event of this plugin has been loaded into the host's definition list, and false
    ''' again after the list is cleared.
    ''' </summary>
    Private EventIsNeeded As Boolean
    ''' <summary>
    ''' Stays Nothing until action 5 or 6 has run; action 4 sends here.
    ''' </summary>
    Private StandardEndPoint As IPEndPoint

    ''' <summary>
    ''' Asks for the action's settings through input boxes. Empty input, a non-number or a port
    ''' outside 1..65535 gives False. On success the layouts are: 0 "port", 2 "port&amp;message", 3
    ''' "ip&amp;port&amp;message", 4 "message", 5 and 6 "port&amp;host".
    ''' </summary>
    Private Function CatchAddinfo(ByRef TheAction As StrucAction, ByVal IsEdit As Boolean) As Boolean Implements IOutput.CatchAddinfo
        Dim bInput As String
        Dim bPortnummer As Integer
        Dim bNachricht As String
        Select Case TheAction.ActionID
            Case 0 'UDP Hören
                bInput = InputBox("Bitte geben Sie die PortNummer ein.", "Portnummer", "8000")
                If bInput = "" Then
                    Return False
                End If
                'nur Ganzzahlen erlauben:
                If Not IsNumeric(bInput) Then
                    Return False
                End If
                ' IsNumeric also accepts decimals, and CInt rounds them to even: "8000.5" becomes
                ' port 8000.
                bPortnummer = CInt(bInput)
                If bPortnummer > 65535 Or bPortnummer < 1 Then
                    Return False
                End If
                TheAction.AdditionalInformation = bPortnummer
                TheAction.Description = "UDP: Hören auf Port " & bPortnummer
            Case 1 'UDP schließen
                TheAction.Description = "UDP: Socket schließen"
            Case 2 'Nachricht broadcasten
                bInput = InputBox("Bitte geben Sie die PortNummer ein.", "Portnummer", "8000")
                If bInput = "" Then
                    Return False
                End If
                'nur Ganzzahlen erlauben:
                If Not IsNumeric(bInput) Then
                    Return False
                End If
                bPortnummer = CInt(bInput)
                If bPortnummer > 65535 Or bPortnummer < 1 Then
                    Return False
                End If
                bNachricht = InputBox("Bitte geben Sie die Nachricht ein, die gesendet werden soll.", "UDP Senden", "")
                If bNachricht = "" Then
                    Return False
                End If
                TheAction.Description = "UDPBroadcast senden auf " & bPortnummer & ": " & bNachricht
                ' ExecuteAction splits this at the first "&", so "8000&a&b" sends "a&b" to port
                ' 8000.
                TheAction.AdditionalInformation = bPortnummer & "&" & bNachricht
            Case 3 'Nachricht an IP senden
                Dim bIP As String
                bIP = InputBox("Bitte geben Sie die Ziel-IP ein.", "Ziel-IP", "127.0.0.1")
                If bIP = "" Then
                    Return False
                End If
                ' The IP is not checked here; IPAddress.Parse in ExecuteAction reads it later. An
                ' empty port needs no separate check, because IsNumeric("") is False.
                TheAction.AdditionalInformation = bIP
                bInput = InputBox("Bitte geben Sie die PortNummer ein.", "Portnummer", "8000")
                'nur Ganzzahlen erlauben:
                If Not IsNumeric(bInput) Then
                    Return False
                End If
                bPortnummer = CInt(bInput)
                If bPortnummer > 65535 Or bPortnummer < 1 Then
                    Return False
                End If
                bNachricht = InputBox("Bitte geben Sie die Nachricht ein, die gesendet werden soll.", "UDP Senden an " & bIP, "")
                If bNachricht = "" Then
                    Return False
                End If
                TheAction.Description = "UDP an " & TheAction.AdditionalInformation & " auf " & bPortnummer & ": " & bNachricht
                ' Layout "ip&port&message". ExecuteAction takes the IP before the first "&" and
                ' the message after the second "&", so the message itself may contain "&".
                TheAction.AdditionalInformation &= "&" & bPortnummer & "&" & bNachricht
                Return True
            Case 4 'Nachricht an Standardhost senden
                ' The stored message is the default, so editing an action shows its current text.
                bNachricht = InputBox("Bitte geben Sie die Nachricht ein, die gesendet werden soll.", "UDP Senden an Standard-Host", TheAction.AdditionalInformation)
                If bNachricht = "" Then
                    Return False
                End If
                TheAction.Description = "UDP ==> Standardhost: " & bNachricht
                TheAction.AdditionalInformation = bNachricht
            Case 5, 6 'Standardhost setzen (IP bzw DNS)
                Dim bIP As String
                bInput = InputBox("Bitte geben Sie die PortNummer ein.", "Portnummer", "8000")
                If bInput = "" Then
                    Return False
                End If
                'nur Ganzzahlen erlauben:
                If Not IsNumeric(bInput) Then
                    Return False
                End If
                bPortnummer = CInt(bInput)
                If bPortnummer > 65535 Or bPortnummer < 1 Then
                    Return False
                End If
                ' Only the prompt wording depends on the ID; an IP (5) and a DNS name (6) are
                ' stored the same way.
                bIP = InputBox("Bitte geben Sie " & IIf(TheAction.ActionID = 5, "die Ziel-IP-Adresse", "die DNS des Zielhosts") & " ein.", "UDP Standardhost", "")
                If bIP = "" Then
                    Return False
                End If
                TheAction.Description = "UDPBroadcast Standardhost setzen: " & bIP & ":" & bPortnummer
                ' The port comes first, so everything after the first "&" is the host, whatever it
                ' contains.
                TheAction.AdditionalInformation = bPortnummer & "&" & bIP
        End Select
        ' Action 1 and unknown IDs are accepted without any input; for unknown IDs Description
        ' stays unchanged.
        Return True
    End Function

    ''' <summary>
    ''' Unpacks AdditionalInformation in the layout that CatchAddinfo wrote for the same ActionID
    ''' and performs the action.
    ''' </summary>
    Sub ExecuteAction(ByRef ActionID As Integer, ByRef AdditionalInformation As String) Implements IOutput.ExecuteAction
        Select Case ActionID
            Case 0 'UDP hören
                ' Stops the old listener before rebinding. Join waits until the thread has ended,
                ' so it no longer uses ConnIn when ConnIn is closed and the port is freed.
                If Not ConnIn Is Nothing Then
                    IncomingThread.Abort()
                    IncomingThread.Join()
                    ConnIn.Close() 'wenn schon ein ConnIn existiert, dann schließen:
                    ConnIn = Nothing
                    IncomingThread = Nothing
                End If
                ' Binds to the given port on all local addresses; the UdpClient constructor throws
                ' if the port is already in use.
                ConnIn = New UdpClient(CInt(AdditionalInformation)) 'und dann neu erstellen
                ConnIn.EnableBroadcast = True  'Damit man auch Broadcast-Meldungen erhält.
                IncomingThread = New Thread(New ThreadStart(AddressOf LookForIncoming))
                IncomingThread.Start()
                Info.Show(EnumInfowichtigkeit.Information_unschädlich, "UDPBroadcast: Höre auf Port " & AdditionalInformation)
            Case 1 'UDP schließen
                If Not ConnIn Is Nothing Then
                    IncomingThread.Abort()
                    IncomingThread.Join()
                    ConnIn.Close()
                    ConnIn = Nothing
                    IncomingThread = Nothing
                End If
                Info.Show(EnumInfowichtigkeit.Information_unschädlich, "Socket geschlossen")
            Case 2 'UDP senden
                Dim pos As Integer
                ' Example: "8000&hi" gives pos 4, so the port is "8000" and the message "hi". The
                ' limited broadcast address only works because LoadPlugin enabled broadcast on
                ' ConnOut.
                pos = AdditionalInformation.IndexOf("&")
                If pos = -1 Then
                    Exit Sub
                End If
                Sende(AdditionalInformation.Substring(pos + 1), New IPEndPoint(IPAddress.Broadcast, CInt(AdditionalInformation.Substring(0, pos))))
            Case 3 'Nachricht an IP senden
                Dim pos As Integer
                Dim pos2 As Integer
                pos = AdditionalInformation.IndexOf("&")
                pos2 = AdditionalInformation.IndexOf("&", pos + 1)
                If pos = -1 Or pos2 = -1 Then
                    Exit Sub
                End If
                Sende(AdditionalInformation.Substring(pos2 + 1), New IPEndPoint(IPAddress.Parse(AdditionalInformation.Substring(0, pos)), CInt(AdditionalInformation.Substring(pos + 1, pos2 - pos - 1))))
            Case 4 'An Standardhost senden
                Sende(AdditionalInformation, StandardEndPoint)
            Case 5 'Standardhost setzen an IP
                Dim pos As Integer
                pos = AdditionalInformation.IndexOf("&")
                StandardEndPoint = New IPEndPoint(IPAddress.Parse(AdditionalInformation.Substring(pos + 1)), AdditionalInformation.Substring(0, pos))
            Case 6 'Standardhost setzen an DNS
                Dim pos As Integer
                pos = AdditionalInformation.IndexOf("&")
                Dim ip() As IPAddress
                ' If the name resolves to several addresses, the first IPv4 one is used, since ConnOut
                ' sends over IPv4, else the first. If it resolves to none, the previous
                ' StandardEndPoint is kept.
                ip = System.Net.Dns.GetHostAddresses(AdditionalInformation.Substring(pos + 1))
                If ip.Length = 0 Then
                    Exit Sub
                End If
                ' Array.Find returns Nothing when no IPv4 address exists, so If falls back to
                ' ip(0).
                StandardEndPoint = New IPEndPoint(If(Array.Find(ip, Function(a) a.AddressFamily = AddressFamily.InterNetwork), ip(0)), AdditionalInformation.Substring(0, pos))
        End Select
    End Sub

    ''' <summary>
    ''' Sends the text as one UTF-8 datagram. A failure is reported through Info rather than thrown,
    ''' so the calling action does not end with an exception.
    ''' </summary>
    Private Sub Sende(ByVal Text As String, ByVal Empfänger As IPEndPoint)
        Dim Sendebytes As Byte()
        Sendebytes = System.Text.Encoding.UTF8.GetBytes(Text)
        Try
            ConnOut.Send(Sendebytes, Sendebytes.Length, Empfänger)
            Info.Show(EnumInfowichtigkeit.Information_unschädlich, "UDP gesendet: " & Text)
        Catch ex As Exception
            Info.Show(EnumInfowichtigkeit.Fehler, "Konnte nicht senden: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on IncomingThread until Abort. Available is polled every 200 ms rather than blocking in
    ''' Receive, and everything queued is drained before the next sleep. Empty datagrams are read
    ''' but not reported.
    ''' </summary>
    Private Sub LookForIncoming()
        Dim Incoming() As Byte
        Do
            Do While ConnIn.Available > 0
                Incoming = ConnIn.Receive(EndPointIn)
                If Incoming.Length > 0 Then
                    IncomingMessage(System.Text.Encoding.UTF8.GetString(Incoming))
                    ' Further datagrams stay queued during this pause and are read on the next
                    ' pass.
                    Thread.Sleep(250) ' Damit nicht alles multipliziert wird
                End If
            Loop
            Thread.Sleep(200)
        Loop
    End Sub

    ''' <summary>
    ''' Runs on the listener thread, so the host's EventRaised is called from that thread. The whole
    ''' received text goes out as the event's additional information.
    ''' </summary>
    Private Sub IncomingMessage(ByVal Text As String)
        Info.Show(EnumInfowichtigkeit.Information_kritisch, "UDPBroadcast empfangen: " & Text)
        ' 0 is the only event index in GetEventList.
        InputHost.EventRaised(New StrucEvent(PluginID, 0, Text))
    End Sub

    ''' <summary>
    ''' Only event 0 exists; its setting is the text to react to. Any other EventID leaves the
    ''' Select and returns the Boolean default, False.
    ''' </summary>
    Function CatchAddinfo(ByRef TheEvent As StrucEvent, ByVal IsEdit As Boolean) As Boolean Implements IInput.CatchAddinfo
        Select Case TheEvent.EventID
            Case 0 'Incoming
                Dim bText As String
                bText = InputBox("Bitte geben Sie die Nachricht ein, auf die reagiert werden soll.", "Nachricht", "")
                If bText = "" Then
                    Return False
                End If
                TheEvent.Description = "UDPBroadcast empfangen: " & bText
                TheEvent.AdditionalInformation = bText
                Return True
        End Select
    End Function

    Function GetEventList() As String() Implements IInput.GetEventList
        ' One entry; its index 0 is the EventID used by CatchAddinfo and IncomingMessage.
        Dim mEventlist(0) As String
        mEventlist(0) = "Broadcast empfangen"
        Return mEventlist
    End Function

    ReadOnly Property HasOptionWindow() As Boolean Implements IOutput.HasOptionWindow, IInput.HasOptionWindow
        Get
            Return False
        End Get
    End Property

    ReadOnly Property PluginID() As Integer Implements IOutput.PluginID, IInput.PluginID
        Get
            ' This ID is also put into each event that IncomingMessage raises.
            Return 23
        End Get
    End Property

    ReadOnly Property PluginName() As String Implements IOutput.PluginName, IInput.PluginName
        Get
            Return "UDPBroadcast"
        End Get
    End Property

    ReadOnly Property PluginType() As EnumPluginType Implements IOutput.PluginType, IInput.PluginType
        Get
            Return EnumPluginType.Output_und_Inputplugin
        End Get
    End Property

    ''' <summary>
    ''' Must run before any broadcast send, since it enables broadcast on ConnOut; the host is kept
    ''' for raising events.
    ''' </summary>
    Sub LoadPlugin(ByRef mHost As IHost) Implements IOutput.LoadPlugin, IInput.LoadPlugin
        InputHost = mHost
        ConnOut.EnableBroadcast = True
    End Sub

    ''' <summary>
    ''' Stops the listener the same way action 1 does, then releases the host and closes ConnOut.
    ''' </summary>
    Sub UnloadPlugin() Implements IOutput.UnloadPlugin, IInput.UnloadPlugin
        If Not ConnIn Is Nothing Then
            IncomingThread.Abort()
            IncomingThread.Join()
            ConnIn.Close()
            ConnIn = Nothing
            IncomingThread = Nothing
        End If
        InputHost = Nothing
        If Not ConnOut Is Nothing Then
            ConnOut.Close()
        End If
        ConnOut = Nothing
    End Sub

    Function GetActionList() As String() Implements IOutput.GetActionList
        ' Seven entries; each index is the ActionID that CatchAddinfo and ExecuteAction handle.
        Dim mActionlist(6) As String
        mActionlist(0) = "Auf Port hören"
        mActionlist(1) = "Listen-Socket schließen"
        mActionlist(2) = "Nachricht broadcasten"
        mActionlist(3) = "Nachricht an IP senden"
        mActionlist(4) = "Nachricht an Standard-Host senden"
        mActionlist(5) = "Standard-Host setzen (IP)"
        mActionlist(6) = "Standard-Host setzen (DNS)"
        Return mActionlist
    End Function

    Sub ShowOptions() Implements IOutput.ShowOptions, IInput.ShowOptions
    End Sub

    Sub DefinitionListCleared() Implements IInput.DefinitionListCleared
        EventIsNeeded = False
    End Sub

    Sub EventLoadedToDefinitionList(ByRef TheEvent As StrucEvent) Implements IInput.EventLoadedToDefinitionList
        EventIsNeeded = True
    End Sub
End Class
