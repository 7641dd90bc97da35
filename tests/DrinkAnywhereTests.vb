Imports System.IO
Imports GTA
Imports Xunit

' The stand-in's state is shared, so every test starts from Game.Reset and all tests stay in
' this one class, which xunit runs one test at a time.
Public Class DrinkAnywhereTests
    Private ReadOnly script As DrinkAnywhere

    ''' <summary>
    ''' Game.Reset runs before the script is built, because Game's lists, sets and player are shared
    ''' across tests and would otherwise carry over from the last test.
    ''' </summary>
    Public Sub New()
        Game.Reset()
        script = New DrinkAnywhere()
        ' Clears whatever building the script recorded, so each assertion sees only what the
        ' test's own ticks asked of the game.
        Game.Log.Clear()
    End Sub

    ' One frame with these keys held, as the hook ticks the script.
    Private Sub Tick(ByVal ParamArray keys() As Keys)
        ' UnionWith only adds, so keys from an earlier Tick stay held until the test clears
        ' KeysHeld itself.
        Game.KeysHeld.UnionWith(keys)
        script.RaiseTick()
    End Sub

    <Fact>
    Public Sub HomeAndRightControlDrinkThenRagdoll()
        ' Wait is recorded and returns at once, so one tick holds the whole sequence, from the
        ' drink through the ragdoll.
        Tick(Keys.Home, Keys.RControlKey)
        Assert.Equal({
            "TASK_PLAY_ANIM_SECONDARY_UPPER_BODY Ped bottle_stand amb@drink_bottle 2 0 0 0 0 5000",
            "Play amb@drink_bottle bottle_stand",
            "Wait 500",
            "SET_CHAR_CURRENT_WEAPON_VISIBLE Ped False",
            "CreateObject amb_wine",
            "ATTACH_OBJECT_TO_PED amb_wine Ped 1232 0.015 -0.005 -0.021 0 0 0 0",
            "MARK_OBJECT_AS_NO_LONGER_NEEDED amb_wine",
            "Wait 4500",
            "Delete amb_wine",
            "Wait 100",
            "SET_CHAR_CURRENT_WEAPON_VISIBLE Ped True",
            "Wait 1000",
            "ForceRagdoll 1500000 True"}, Game.Log)
        Assert.True(Game.LocalPlayer.CanControlRagdoll)
    End Sub

    <Fact>
    Public Sub BothGameKeysDrinkButOneKeyAloneDoesNothing()
        ' The log is never cleared here, so the later Assert.Empty covers all three frames: Home
        ' alone, RControlKey alone, and game key 23 alone.
        Tick(Keys.Home)
        Game.KeysHeld.Clear()
        Tick(Keys.RControlKey)
        Game.KeysHeld.Clear()
        Game.GameKeysHeld.Add(CType(23, GameKey))
        Tick()
        Assert.Empty(Game.Log)
        Game.GameKeysHeld.Add(CType(86, GameKey))
        Tick()
        Assert.Contains("CreateObject amb_wine", Game.Log)
    End Sub

    <Fact>
    Public Sub BusyCharacterRagdollsAtOnceButNotInAVehicle()
        Game.LocalPlayer.Character.isIdle = False
        Tick(Keys.Home, Keys.RControlKey)
        Assert.Equal({"ForceRagdoll 1500000 True"}, Game.Log)
        ' Emptied so the next assertion sees only the second frame.
        Game.Log.Clear()
        Game.LocalPlayer.Character.isInVehicle = True
        Tick(Keys.Home, Keys.RControlKey)
        Assert.Empty(Game.Log)
    End Sub

    <Fact>
    Public Sub DrinkSkipsTheFallbackAndDetachesTheBottleFromARagdoll()
        ' With the clip already playing, no Play is expected; with the character already
        ' ragdolled, a detach is expected after the attach.
        Game.LocalPlayer.Character.Animation.Playing.Add("amb@drink_bottle bottle_stand")
        Game.LocalPlayer.Character.isRagdoll = True
        Tick(Keys.Home, Keys.RControlKey)
        Assert.DoesNotContain("Play amb@drink_bottle bottle_stand", Game.Log)
        Dim attach As Integer = Game.Log.FindIndex(Function(l) l.StartsWith("ATTACH_OBJECT_TO_PED"))
        ' The attach >= 0 check matters because a missing attach gives -1, which any found detach
        ' index would exceed.
        Assert.True(Game.Log.IndexOf("DETACH_OBJECT amb_wine Ped") > attach AndAlso attach >= 0)
    End Sub

    <Fact>
    Public Sub GesturesAreBlockedOnlyWhileBottleWalkPlays()
        Dim ped As Ped = Game.LocalPlayer.Character
        ped.Animation.Playing.Add("amb@drink_bottle bottle_walk")
        ' A tick with no keys still sets BlockGestures, which follows whether bottle_walk is
        ' playing at that tick.
        Tick()
        Assert.True(ped.BlockGestures)
        ped.Animation.Playing.Clear()
        Tick()
        Assert.False(ped.BlockGestures)
    End Sub

    <Fact>
    Public Sub DrunkCamUsesTheDoublerAndCamTime()
        script.DrunkCam()
        Assert.Equal({"SET_DRUNK_CAM Ped 2 10000"}, Game.Log)
    End Sub

    <Fact>
    Public Sub PratfallTurnsGravityOffForFiveSeconds()
        script.Pratfall()
        Assert.Equal({"ForceRagdoll 6000 False", "SET_CHAR_GRAVITY Ped False", "Wait 5000", "SET_CHAR_GRAVITY Ped True"}, Game.Log)
    End Sub

    <Fact>
    Public Sub IntervalFollowsTheFrameRate()
        ' Both cases fit 250 / FPS, so 50 gives 5 and 25 gives 10. Game.Reset leaves FPS alone, so
        ' the test ends by setting it back to 25.
        Game.FPS = 50
        Assert.Equal(5.0, CDbl(DrinkAnywhere.intervalFix()), 3)
        Game.FPS = 25
        Assert.Equal(10.0, CDbl(DrinkAnywhere.intervalFix()), 3)
    End Sub

    <Fact>
    Public Sub ConfigFileIsCreatedEmptyOnlyWhenMissing()
        ' The config path is relative to the current directory, which is process-wide. Finally
        ' restores that directory and deletes the folder even when an assertion fails.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim config As String = Path.Combine(folder, "Scripts", "DAConfig.ini")
        Directory.CreateDirectory(Path.GetDirectoryName(config))
        Dim before As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = folder
        Try
            script.checkCONFIGexists()
            Assert.Equal("", File.ReadAllText(config))
            File.WriteAllText(config, "[Keys]")
            ' A second call on an existing file must leave its text unchanged.
            script.checkCONFIGexists()
            Assert.Equal("[Keys]", File.ReadAllText(config))
        Finally
            Environment.CurrentDirectory = before
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
