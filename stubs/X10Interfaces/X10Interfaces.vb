' Stand-in for the host program's plug-in interface assembly X10Interfaces: only the members that
' the plug-in uses, written from its calls.

Public Enum EnumPluginType
    Output_und_Inputplugin
End Enum

Public Enum EnumInfowichtigkeit
    Information_unschädlich
    Information_kritisch
    Fehler
End Enum

Public Structure StrucAction
    Public ActionID As Integer
    Public AdditionalInformation As String
    Public Description As String
End Structure

Public Structure StrucEvent
    Public PluginID As Integer
    Public EventID As Integer
    Public AdditionalInformation As String
    Public Description As String

    Public Sub New(ByVal PluginID As Integer, ByVal EventID As Integer, ByVal AdditionalInformation As String)
        Me.PluginID = PluginID
        Me.EventID = EventID
        Me.AdditionalInformation = AdditionalInformation
    End Sub
End Structure

''' <summary>What the host offers a plug-in.</summary>
Public Interface IHost
    Sub EventRaised(ByVal TheEvent As StrucEvent)
End Interface

''' <summary>A plug-in that offers actions.</summary>
Public Interface IOutput
    ReadOnly Property HasOptionWindow() As Boolean
    ReadOnly Property PluginID() As Integer
    ReadOnly Property PluginName() As String
    ReadOnly Property PluginType() As EnumPluginType
    Sub LoadPlugin(ByRef mHost As IHost)
    Sub UnloadPlugin()
    Sub ShowOptions()
    Function GetActionList() As String()
    Function CatchAddinfo(ByRef TheAction As StrucAction, ByVal IsEdit As Boolean) As Boolean
    Sub ExecuteAction(ByRef ActionID As Integer, ByRef AdditionalInformation As String)
End Interface

''' <summary>A plug-in that raises events.</summary>
Public Interface IInput
    ReadOnly Property HasOptionWindow() As Boolean
    ReadOnly Property PluginID() As Integer
    ReadOnly Property PluginName() As String
    ReadOnly Property PluginType() As EnumPluginType
    Sub LoadPlugin(ByRef mHost As IHost)
    Sub UnloadPlugin()
    Sub ShowOptions()
    Function GetEventList() As String()
    Function CatchAddinfo(ByRef TheEvent As StrucEvent, ByVal IsEdit As Boolean) As Boolean
    Sub DefinitionListCleared()
    Sub EventLoadedToDefinitionList(ByRef TheEvent As StrucEvent)
End Interface

''' <summary>The host's message display, here one line on standard output.</summary>
Public Module Info
    Public Sub Show(ByVal Wichtigkeit As EnumInfowichtigkeit, ByVal Text As String)
        Console.WriteLine(Wichtigkeit.ToString() & ": " & Text)
    End Sub
End Module
