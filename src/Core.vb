' Adds a drinking action to the game: holding a key combination makes the player character drink
' from a wine bottle and then fall into a long, player-steerable ragdoll, optionally with a drunk
' camera. The generated My.Resources and My.Settings modules at the top only supply lazily built
' resource and settings accessors. In the script class, the constructor fixes the tick interval,
' turns UseAnim into the Drinkfirst and DrinkSkipAnim flags, and requests the model and
' animations. After that, general_tick polls the keys every tick and routes to Drink or Ragdoll
' from those flags. Drink blocks the script with Wait calls while the bottle prop exists, and
' BottleOBJ is shared state.
Imports GTA
Imports GTA.Native
Imports System.IO
Imports System.Text

Namespace My.Resources
    ''' <summary>
    ''' Generated resource accessor; its only state is the cached manager and the optional culture
    ''' override below.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        ''' <summary>
        ''' Stays Nothing until ResourceManager is first read, then holds the one manager reused by
        ''' every later read.
        ''' </summary>
        Private resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' Holds whatever was last assigned through Culture; it stays Nothing until something sets
        ''' it.
        ''' </summary>
        Private resourceCulture As Global.System.Globalization.CultureInfo

        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' The manager is built only on first access, looking up resources named
                ' "Resources" in this assembly; later calls return the cached instance.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
    End Module
End Namespace

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' A single settings instance for the whole program, wrapped by Synchronized so access from
        ''' several threads is serialized.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        ''' <summary>
        ''' Every caller gets the same shared instance created above.
        ''' </summary>
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace

Namespace My

    ''' <summary>
    ''' Gives code the short My.Settings name for MySettings.Default.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        ''' <summary>
        ''' Returns the shared synchronized settings instance, not a new one.
        ''' </summary>
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                Return Global.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace

''' <summary>
''' Runs as a hooked game script; the base Script supplies Player, Interval, Wait, Settings and the
''' Tick event used below.
''' </summary>
Public Class DrinkAnywhere
    Inherits Script

    ' #### Configuration
    Dim CONFIG As String = ".\Scripts\DAConfig.ini" 'The path to the config file (Must be in the same path as scorhook)
    ''' <summary>
    ''' Read only in the constructor: 0 clears Drinkfirst, 1 sets Drinkfirst, and 2 sets
    ''' DrinkSkipAnim while leaving Drinkfirst at its default True.
    ''' </summary>
    Dim UseAnim As Int16 = 1 'When 1, play the bottleholding+sipping animation on H. When 2, don't.
    ''' <summary>
    ''' With KBSingle False, the default, general_tick needs KBKey1 and KBKey2 held together.
    ''' </summary>
    Dim KBKey1 As Keys = Keys.Home
    Dim KBKey2 As Keys = Keys.RControlKey
    Dim InfofromCONFIG As String
    ''' <summary>
    ''' Chooses between the single-key test (KBKey1 alone) and the two-key test in general_tick.
    ''' </summary>
    Dim KBSingle As Boolean
    ''' <summary>
    ''' Scales the ragdoll length, so Ragdoll passes 750000 * 2 = 1500000 to ForceRagdoll; it is
    ''' also the second SET_DRUNK_CAM argument.
    ''' </summary>
    Dim DrunkTimeDoubler As Int16 = 2 'Seems a good setting
    Private Shared DrunkTime As Double = 750000 '750000 works great
    ''' <summary>
    ''' Counted in seconds by Drink: 3 waits 3000 ms, and 0 or any negative value falls back to a
    ''' 1000 ms wait.
    ''' </summary>
    Dim DrunkDelay As Integer = 1 'Delay between the end of the Drink Animation and ragdoll, and drunk cam
    Dim DrunkDriving As Boolean = False
    Dim CameraEffect As Boolean = False
    ''' <summary>
    ''' Written only by isClimbing; true when any listed climb_std animation is playing.
    ''' </summary>
    Private Shared Climbing As Boolean = False
    Dim Drinkfirst As Boolean = True
    ''' <summary>
    ''' Gates Drink in general_tick; when it is False and the skip-animation path is active, the key
    ''' press only ragdolls.
    ''' </summary>
    Dim DrinkABLE As Boolean = True
    Dim DrinkSkipAnim As Boolean = False
    Private Shared DrinkTime As Boolean = False
    ''' <summary>
    ''' Passed as the third SET_DRUNK_CAM argument by DrunkCam.
    ''' </summary>
    Dim CamTime As Double = 10000 'Sounds good
    Dim Drunk As Boolean = False
    Dim Stumbletime As Double 'Drunken stumbling
    Dim ActivateETA As Int16 'ETA for the "Activate" animation

    ' ## Base For Scripts - Do Not Change (Used for storing propretary data)
    Private Shared BottleOBJ As GTA.Object = Nothing
    Dim animSetDrink As GTA.AnimationSet
    Dim animSetDrinkStart As GTA.AnimationSet
    Dim animSetDrinkStop As GTA.AnimationSet
    Dim animSetDrinkSipYes As GTA.AnimationSet
    Dim animSetDrinkSipNo As GTA.AnimationSet
    Dim animSetClimb As GTA.AnimationSet

    ' ## API Functions - Do Not Change (Needed for configuration)
    Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
    Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32

    ' ## Make Interval Settings Adjust For Frame Limiter
    Private Shared myInterval As Double = 10
    ''' <summary>
    ''' Scales the base period by frame rate: at 25 FPS it returns 10, and at 50 FPS it returns 5.
    ''' </summary>
    Public Shared Function intervalFix()
        Return myInterval * (25.0F / Game.FPS)
    End Function

    ' ## INI Reader - Do Not Change (Used for reading the config file)
    Private Function ReadIniINT(ByVal opt As String, ByVal cat As String, ByVal def As Integer) As Integer
        ' When a lookup with an empty default compares equal to "", def is written back so the key
        ' exists, then the value is read again with def as fallback.
        If Settings.GetValueInteger(opt, cat, "") = "" Then
            Settings.SetValue(opt, cat, def)
        End If
        Return Settings.GetValueInteger(opt, cat, def)
    End Function
    Private Function ReadIniKey(ByVal opt As String, ByVal cat As String, ByVal def As Keys) As Keys
        ' Same write-default-then-read pattern as ReadIniINT, for key bindings.
        If Settings.GetValueKey(opt, cat, "") = "" Then
            Settings.SetValue(opt, cat, def)
        End If
        Return Settings.GetValueKey(opt, cat, def)
    End Function
    Private Function ReadIniBoolean(ByVal opt As String, ByVal cat As String, ByVal def As Boolean) As Boolean
        ' Same write-default-then-read pattern, for booleans.
        If Settings.GetValueBool(opt, cat, "") = "" Then
            Settings.SetValue(opt, cat, def)
        End If
        Return Settings.GetValueBool(opt, cat, def)
    End Function

    ' ## INI Functions - If possible consider using INI Reader above instead, as this method causes extra lag when fetching variables
    Private Function ReadINI(ByVal key_name As String, ByVal section_name As String, ByVal default_value As String) As String
        ' Values longer than the 500-character buffer come back truncated by
        ' GetPrivateProfileString.
        Dim value_string_builder As New StringBuilder(500)
        ' The Win32 call takes the section before the key, the reverse of ReadINI's own parameter
        ' order.
        GetPrivateProfileString(section_name, key_name, default_value, value_string_builder, 500, CONFIG)
        Return value_string_builder.ToString
    End Function
    Private Sub WriteINI(ByVal key_name As String, ByVal section_name As String, ByVal value As String)
        ' Same section-then-key order as ReadINI; the file path is always CONFIG.
        WritePrivateProfileString(section_name, key_name, value, CONFIG)
    End Sub
    Sub checkCONFIGexists()
        ' Creates an empty config file when none exists; Dispose releases the handle so later
        ' profile calls can open the file.
        If Not File.Exists(CONFIG) Then
            File.CreateText(CONFIG).Dispose()
            Wait(100)
        End If
    End Sub

    Public Sub New()
        ' Sets the tick period to 10 ms, so general_tick polls the keys that often.
        Interval = myInterval

        ' UseAnim values outside 0 to 2 leave both flags at their field defaults.
        Select Case UseAnim
            Case 0
                Drinkfirst = False
            Case 1
                Drinkfirst = True
            Case 2
                DrinkSkipAnim = True
        End Select

        ' Request Animations
        animSetDrink = New AnimationSet("amb@drink_bottle")
        animSetDrinkStart = New AnimationSet("amb@bottle_create")
        animSetDrinkStop = New AnimationSet("amb@bottle_destroy")
        animSetDrinkSipYes = New AnimationSet("amb@bottle_idle")
        animSetDrinkSipNo = New AnimationSet("amb@bottle_hold")
        animSetClimb = New AnimationSet("climb_std")

        ' Load Stuff
        Native.Function.Call("REQUEST_MODEL", "amb_wine")
        ' Requests the bottle animation names used by the drinking routine.
        Native.Function.Call("REQUEST_ANIMS", "bottle_walk")
        Native.Function.Call("REQUEST_ANIMS", "bottle_stand")
        Native.Function.Call("REQUEST_ANIMS", "stand_create")
        Native.Function.Call("REQUEST_ANIMS", "walk_create")
        Native.Function.Call("REQUEST_ANIMS", "destroy_stand")
        Native.Function.Call("REQUEST_ANIMS", "destroy_walk")
        Native.Function.Call("REQUEST_ANIMS", "hold_stand")
        Native.Function.Call("REQUEST_ANIMS", "hold_walk")
        Native.Function.Call("REQUEST_ANIMS", "drink_stand")
        Native.Function.Call("REQUEST_ANIMS", "drink_walk")

    End Sub
    ''' <summary>
    ''' Does nothing while the character is in a vehicle; otherwise it forces a long ragdoll and
    ''' lets the player steer it.
    ''' </summary>
    Sub Ragdoll() 'Entering/leaving vehicles breaks the drunken effect - Fix your life Rockstart
        If Player.Character.isInVehicle Then
            Exit Sub
        End If
        ' The second argument here is True, unlike Pratfall's short ragdoll.
        Player.Character.ForceRagdoll(DrunkTime * DrunkTimeDoubler, True)
        ' Lets the player steer the ragdoll instead of lying passive.
        Player.CanControlRagdoll = True
    End Sub
    ''' <summary>
    ''' Runs the full drink only if the character is idle, but Ragdoll at the end runs either way.
    ''' The sequence blocks for 500 + 4500 + 100 ms plus the drunk delay.
    ''' </summary>
    Sub Drink() ' Do the drinking (Prop Animation)
        If Player.Character.isIdle Then
            ' Plays the sip on the upper body for 5000 ms; the Wait calls below add up to the same
            ' 500 + 4500.
            Native.Function.Call("TASK_PLAY_ANIM_SECONDARY_UPPER_BODY", Player.Character, "bottle_stand", "amb@drink_bottle", 2.0F, 0, 0, 0, 0, 5000)
            ' Falls back to a full animation play when the secondary upper-body task did not
            ' start.
            If Player.Character.Animation.isPlaying(animSetDrink, "bottle_stand") = False Then
                Player.Character.Animation.Play(animSetDrink, "bottle_stand", 2.0F)
            End If
            Wait(500)
            Native.Function.Call("SET_CHAR_CURRENT_WEAPON_VISIBLE", Player.Character, False)
            ' Spawns the bottle near the character; the attach call below moves it onto the
            ' character.
            BottleOBJ = World.CreateObject("amb_wine", Player.Character.Position.Around(99))
            Native.Function.Call("ATTACH_OBJECT_TO_PED", BottleOBJ, Player.Character, 1232, 0.015F, -0.005F, -0.021F, 0.0F, 0.0F, 0.0F, 0)
            ' Hands cleanup of the prop to the game, yet Delete below still removes it explicitly.
            Native.Function.Call("MARK_OBJECT_AS_NO_LONGER_NEEDED", BottleOBJ)
            ' A ragdolling character cannot hold the prop, so it is detached right away.
            If Player.Character.isRagdoll Then
                Native.Function.Call("DETACH_OBJECT", BottleOBJ, Player.Character)
            End If
            Wait(4500)

            ' Deletes the prop after the 4500 ms hold, before the weapon is shown again.
            BottleOBJ.Delete()
            Wait(100)
            Native.Function.Call("SET_CHAR_CURRENT_WEAPON_VISIBLE", Player.Character, True)

            ' Values of DrunkDelay below 1 still wait one full second.
            If (DrunkDelay < 1) Then
                Wait(1000)
            Else
                Wait(DrunkDelay * 1000)
            End If

            ' The drunk camera is applied only when CameraEffect is True, and it is False by
            ' default.
            If CameraEffect Then
                DrunkCam()
            End If

        End If
        ' Sits outside the idle check, so a busy character is still ragdolled without drinking.
        Ragdoll()
    End Sub
    Sub DrunkCam()
        ' Uses DrunkTimeDoubler and CamTime as the drunk-camera arguments.
        Native.Function.Call("SET_DRUNK_CAM", Player.Character, DrunkTimeDoubler, CamTime)
    End Sub
    Sub isClimbing()
        ' Resets the flag first, so it ends True only when one of the checks below matches in this
        ' call; their order does not matter.
        Climbing = False
        If Player.Character.Animation.isPlaying(animSetClimb, "climb_idle") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "climb_jump") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "fall_back") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "fall_fall") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "fall_front") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "fall_glide") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "fall_land") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "hang_drop_rifle") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "hang_drop_unarmed") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "hang_to_waist") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "ladder_climb") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "ladder_climb_down") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "ladder_climb_down_run") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "ladder_climb_run") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "ladder_getoff_top") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "ladder_geton") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "ladder_geton_top") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "ladder_geton_topb") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "ladder_idle") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "ladder_idle_ambient") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "ladder_jumpoff") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "ladder_slide") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "landing_head_height") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "landing_stretch_height") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "landing_waist_height") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "shimmy_l") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "shimmy_r") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "vault_end") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "vault_endr") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "vault_start") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "vault_startr") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "vault_start_standing") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "vault_start_standing_r") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "vault_to_stand_rifle") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "vault_to_stand_rifle_r") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "vault_to_stand_unarmed") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "vault_to_stand_unarmed_r") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "waist_to_hang") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "waist_to_stand_rifle") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "waist_to_stand_unarmed") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "waist_to_vault") Then
            Climbing = True
        End If
        If Player.Character.Animation.isPlaying(animSetClimb, "waist_to_vault_shallow") Then
            Climbing = True
        End If
    End Sub

    Sub CanDrink()
        ' Re-enables the Drink path in general_tick.
        DrinkABLE = True
    End Sub
    ''' <summary>
    ''' Forces a 6000 ms ragdoll and turns gravity off for 5000 ms, then turns it back on.
    ''' </summary>
    Sub Pratfall()
        Player.Character.ForceRagdoll(6000, False)
        Native.Function.Call("SET_CHAR_GRAVITY", Player.Character, False)
        Wait(5000)
        Native.Function.Call("SET_CHAR_GRAVITY", Player.Character, True)
    End Sub
    Private Sub msg(ByVal smsg As String, ByVal duracao As Integer)
        ' Shows smsg on screen at once for duracao, the display time.
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, duracao, 1)
    End Sub
    Private Sub general_tick(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Tick
        ' Fires on the two game keys held together, or on the keyboard test chosen by KBSingle.
        ' Because it polls each tick, a held combination triggers again as soon as Drink returns.
        If (Game.isGameKeyPressed(CType(23, GameKey)) And Game.isGameKeyPressed(CType(86, GameKey))) Or (KBSingle And Game.isKeyPressed(KBKey1)) Or (Not KBSingle And (Game.isKeyPressed(KBKey1) And Game.isKeyPressed(KBKey2))) Then
            ' With UseAnim 2 this branch runs: it drinks if DrinkABLE is True, otherwise it only
            ' ragdolls.
            If DrinkSkipAnim And Drinkfirst Then
                If DrinkABLE Then
                    Drink()
                ElseIf DrinkABLE = False Then
                    Ragdoll()
                End If
            ElseIf Not DrinkSkipAnim And Drinkfirst Then
                If DrinkABLE Then
                    Drink()
                End If
            ElseIf UseAnim = 0 Then
                Ragdoll()
            End If
        End If

        'Gestures And Drinking Wine Only != Fun
        If Player.Character.Animation.isPlaying(animSetDrink, "bottle_walk") Then
            Player.Character.BlockGestures = True
        Else
            Player.Character.BlockGestures = False
        End If
    End Sub
    ''' <summary>
    ''' Console commands are received but not acted on.
    ''' </summary>
    Private Sub console_CMD(ByVal sender As Object, ByVal e As ConsoleEventArgs) Handles MyBase.ConsoleCommand
    End Sub
    ''' <summary>
    ''' Per-frame drawing is hooked but draws nothing.
    ''' </summary>
    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GraphicsEventArgs) Handles MyBase.PerFrameDrawing
    End Sub
End Class
