' Stand-in for the host program that loads the plug-in: it does the host's part and no more. It
' loads clsBroadcast, lists its actions and events, and defines and runs them from commands on
' standard input:
'   a N   define action N (the plug-in asks for its settings) and run it
'   e N   define event N (the plug-in asks for its settings) and hand it to the plug-in
'   q     unload the plug-in and end (so does the end of the input)
Imports System.Collections.Concurrent
Imports X10Interfaces
Imports X10UDPBroadcast

Public Class Host
    Implements IHost

    Private ReadOnly Plugin As New clsBroadcast
    Private ReadOnly DefinedEvents As New ConcurrentQueue(Of StrucEvent)

    Public Shared Sub Main()
        Call New Host().Run()
    End Sub

    Private Sub Run()
        Plugin.LoadPlugin(Me)
        Console.WriteLine("Plug-in: " & Plugin.PluginName)
        ShowList("Actions (a N):", Plugin.GetActionList())
        ShowList("Events (e N):", Plugin.GetEventList())
        Dim Line As String = Console.ReadLine()
        Do Until Line Is Nothing OrElse Line.Trim() = "q"
            Dim Command() As String = Line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim Index As Integer
            Select Case If(Command.Length = 2 AndAlso Integer.TryParse(Command(1), Index), Command(0), "")
                Case "a"
                    DefineAndRunAction(Index)
                Case "e"
                    DefineEvent(Index)
                Case Else
                    Console.WriteLine("Commands: a N, e N, q")
            End Select
            Line = Console.ReadLine()
        Loop
        ' The plug-in's listener thread keeps the program running until the plug-in is unloaded.
        Plugin.UnloadPlugin()
    End Sub

    Private Shared Sub ShowList(ByVal Title As String, ByVal Entries() As String)
        Console.WriteLine(Title)
        For Index As Integer = 0 To Entries.Length - 1
            Console.WriteLine("  " & Index & ": " & Entries(Index))
        Next
    End Sub

    Private Sub DefineAndRunAction(ByVal ActionID As Integer)
        Dim TheAction As New StrucAction With {.ActionID = ActionID}
        If Not DirectCast(Plugin, IOutput).CatchAddinfo(TheAction, False) Then
            Console.WriteLine("Nothing set.")
            Return
        End If
        Console.WriteLine("Action: " & TheAction.Description)
        Try
            Plugin.ExecuteAction(TheAction.ActionID, TheAction.AdditionalInformation)
        Catch ex As Exception
            Console.WriteLine("The action failed: " & ex.Message)
        End Try
    End Sub

    Private Sub DefineEvent(ByVal EventID As Integer)
        Dim TheEvent As New StrucEvent(Plugin.PluginID, EventID, Nothing)
        If Not DirectCast(Plugin, IInput).CatchAddinfo(TheEvent, False) Then
            Console.WriteLine("Nothing set.")
            Return
        End If
        Console.WriteLine("Event: " & TheEvent.Description)
        DefinedEvents.Enqueue(TheEvent)
        Plugin.EventLoadedToDefinitionList(TheEvent)
    End Sub

    Public Sub EventRaised(ByVal TheEvent As StrucEvent) Implements IHost.EventRaised
        Console.WriteLine("Raised: plug-in " & TheEvent.PluginID & ", event " & TheEvent.EventID & ": " & TheEvent.AdditionalInformation)
        For Each Defined As StrucEvent In DefinedEvents
            If Defined.PluginID = TheEvent.PluginID AndAlso Defined.EventID = TheEvent.EventID AndAlso Defined.AdditionalInformation = TheEvent.AdditionalInformation Then
                Console.WriteLine("Matches the defined event: " & Defined.Description)
            End If
        Next
    End Sub
End Class
