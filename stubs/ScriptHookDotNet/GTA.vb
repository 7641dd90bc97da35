' A stand-in for the game's .NET script hook (namespace GTA), which cannot be had here. It holds
' only what the script calls. No game runs: each thing the script asks of the game is recorded,
' in order, as one line in Game.Log; the keys held, the frame rate and the character's state are
' plain values that the caller sets. RaiseTick does the hook's part of ticking the script.
Imports System.Globalization

Public Class Script
    Public Event Tick As EventHandler
    Public Event ConsoleCommand As EventHandler(Of ConsoleEventArgs)
    Public Event PerFrameDrawing As EventHandler(Of GraphicsEventArgs)

    Public Property Interval As Integer
    Public ReadOnly Property Settings As New SettingsFile

    Public ReadOnly Property Player As Player
        Get
            Return Game.LocalPlayer
        End Get
    End Property

    ' The game's Wait hands the frame back to the game; here it is recorded and returns at once.
    Public Sub Wait(ByVal ms As Integer)
        Game.Record("Wait " & ms)
    End Sub

    ' The host's part: the hook raises Tick every Interval ms.
    Public Sub RaiseTick()
        RaiseEvent Tick(Me, EventArgs.Empty)
    End Sub
End Class

Public Class ConsoleEventArgs
    Inherits EventArgs
End Class

Public Class GraphicsEventArgs
    Inherits EventArgs
End Class

Public Class Game
    Public Shared ReadOnly Log As New List(Of String)
    Public Shared ReadOnly KeysHeld As New HashSet(Of Keys)
    Public Shared ReadOnly GameKeysHeld As New HashSet(Of GameKey)
    Public Shared FPS As Single = 25
    Public Shared LocalPlayer As New Player

    ' Starts again from a new player, with nothing held and nothing recorded.
    Public Shared Sub Reset()
        Log.Clear()
        KeysHeld.Clear()
        GameKeysHeld.Clear()
        LocalPlayer = New Player
    End Sub

    Friend Shared Sub Record(ByVal line As String)
        Log.Add(line)
    End Sub

    Public Shared Function isKeyPressed(ByVal key As Keys) As Boolean
        Return KeysHeld.Contains(key)
    End Function

    Public Shared Function isGameKeyPressed(ByVal key As GameKey) As Boolean
        Return GameKeysHeld.Contains(key)
    End Function
End Class

' The game's keys are known here by number only.
Public Enum GameKey
    None = 0
End Enum

Public Class Player
    Public ReadOnly Character As New Ped
    Public CanControlRagdoll As Boolean
End Class

Public Class Ped
    Public isInVehicle As Boolean
    Public isIdle As Boolean = True
    Public isRagdoll As Boolean
    Public BlockGestures As Boolean
    Public Position As Vector3
    Public ReadOnly Animation As New PedAnimation

    Public Sub ForceRagdoll(ByVal duration As Integer, ByVal flag As Boolean)
        Game.Record("ForceRagdoll " & duration & " " & flag)
        isRagdoll = True
    End Sub

    Public Overrides Function ToString() As String
        Return "Ped"
    End Function
End Class

Public Class PedAnimation
    ' The clips playing now, as "set clip"; the caller may add the game's own.
    Public ReadOnly Playing As New HashSet(Of String)

    Public Function isPlaying(ByVal animSet As AnimationSet, ByVal clip As String) As Boolean
        Return Playing.Contains(animSet.Name & " " & clip)
    End Function

    Public Sub Play(ByVal animSet As AnimationSet, ByVal clip As String, ByVal speed As Single)
        Game.Record("Play " & animSet.Name & " " & clip)
        Playing.Add(animSet.Name & " " & clip)
    End Sub
End Class

Public Class AnimationSet
    Public ReadOnly Name As String

    Public Sub New(ByVal name As String)
        Me.Name = name
    End Sub
End Class

Public Structure Vector3
    Public X, Y, Z As Single

    ' A point at the given distance from this one, in a random direction on the ground.
    Public Function Around(ByVal distance As Single) As Vector3
        Dim angle As Double = New Random().NextDouble() * 2 * Math.PI
        Return New Vector3 With {.X = X + distance * CSng(Math.Cos(angle)), .Y = Y + distance * CSng(Math.Sin(angle)), .Z = Z}
    End Function
End Structure

Public Class World
    Public Shared Function CreateObject(ByVal model As String, ByVal position As Vector3) As [Object]
        Game.Record("CreateObject " & model)
        Return New [Object](model)
    End Function
End Class

Public Class [Object]
    Public ReadOnly Model As String

    Public Sub New(ByVal model As String)
        Me.Model = model
    End Sub

    Public Sub Delete()
        Game.Record("Delete " & Model)
    End Sub

    Public Overrides Function ToString() As String
        Return Model
    End Function
End Class

Public Class SettingsFile
    Private ReadOnly values As New Dictionary(Of String, Object)

    Public Sub SetValue(ByVal name As String, ByVal category As String, ByVal value As Object)
        values(category & "." & name) = value
    End Sub

    Public Function GetValueInteger(ByVal name As String, ByVal category As String, ByVal defaultValue As Integer) As Integer
        Return CInt(GetValue(name, category, defaultValue))
    End Function

    Public Function GetValueKey(ByVal name As String, ByVal category As String, ByVal defaultValue As Keys) As Keys
        Return CType(GetValue(name, category, defaultValue), Keys)
    End Function

    Public Function GetValueBool(ByVal name As String, ByVal category As String, ByVal defaultValue As Boolean) As Boolean
        Return CBool(GetValue(name, category, defaultValue))
    End Function

    Private Function GetValue(ByVal name As String, ByVal category As String, ByVal defaultValue As Object) As Object
        Dim value As Object = Nothing
        If values.TryGetValue(category & "." & name, value) Then Return value
        Return defaultValue
    End Function
End Class

Namespace Native
    Public Class [Function]
        ' Records the native's name and its arguments, numbers written the invariant way.
        Public Shared Sub [Call](ByVal name As String, ByVal ParamArray args() As Object)
            Game.Record(name & " " & String.Join(" ", args.Select(Function(a) Convert.ToString(a, CultureInfo.InvariantCulture))))
        End Sub
    End Class
End Namespace
