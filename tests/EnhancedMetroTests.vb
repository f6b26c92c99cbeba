Imports System.IO
Imports GTA
Imports GTA.Math
Imports Xunit

' Each test loads the script from scripts\ with the example host, feeds it the host's commands and
' reads what the player gets. The host's world is shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class EnhancedMetroTests
    Private Const Ini As String = "scripts/EnhancedMetro.ini"

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each one begins with a restarted host: money
    ''' 100, no input, an empty screen and freshly created scripts.
    ''' </summary>
    Public Sub New()
        Host.Program.Start()
    End Sub

    ''' <summary>Restarts the host with these settings in place of the shipped ones.</summary>
    Private Sub StartWith(settings As String)
        ' The shipped file is kept and written back in Finally, so later tests read it again even
        ' when Start throws.
        Dim shipped = File.ReadAllText(Ini)
        Try
            ' Each space becomes a line feed, so "DISPLAYX=50 DISPLAYY=60" turns into two
            ' KEY=VALUE lines under [SETTINGS]; a value therefore cannot hold a space.
            File.WriteAllText(Ini, "[SETTINGS]" & vbLf & settings.Replace(" ", vbLf))
            ' The settings are read while Start creates the scripts, so the temporary file only
            ' has to exist during this call.
            Host.Program.Start()
        Finally
            File.WriteAllText(Ini, shipped)
        End Try
    End Sub

    Private Sub Run(ParamArray commands As String())
        For Each line In commands
            Host.Program.Run(line)
        Next
    End Sub

    Private Function Shows(item As String) As Boolean
        ' A prefix match lets a test leave out later fields such as scale, colour or font.
        Return Frame.Screen.Exists(Function(line) line.StartsWith(item))
    End Function

    Private Sub AssertShows(ParamArray items As String())
        For Each item In items
            ' The item doubles as the failure message, naming the screen line that was missing.
            Assert.True(Shows(item), item)
        Next
    End Sub

    Private ReadOnly Property Player As Ped
        Get
            Return Game.Player.Character
        End Get
    End Property

    <Fact>
    Public Sub SettingsPlaceBothBoardsAndSetTheCustomKeys()
        ' The host clears presses after each tick, and the board appears one tick after the press,
        ' which is why two ticks are run.
        Run("at 102 -1712 30", "press Context", "tick 2")
        ' 400 by 163 is the platform board; the in-train board below is 400 by 115.
        AssertShows("rectangle at 13,13 size 400,163")

        StartWith("DISPLAYX=50 DISPLAYY=60 ENABLECUSTOMDISPLAYKEY=True CUSTOMDISPLAYKEY=G ENABLECUSTOMSKIPWAITINGKEY=True CUSTOMSKIPWAITINGKEY=H")
        Run("at 102 -1712 30", "press Context", "tick 2")
        ' Once the custom display key is enabled, Context no longer opens the board.
        Assert.Empty(Frame.Screen)
        ' "key" both raises KeyDown and holds the key down until "up", so the board is checked on
        ' the tick after the release.
        Run("key G", "tick", "up G", "tick")
        AssertShows("rectangle at 50,60 size 400,163")
        ' H followed by PhoneSelect lands where Phone followed by PhoneSelect does from the same
        ' platform at the end of the skip test.
        Run("key H", "tick", "up H", "press PhoneSelect", "tick")
        Assert.Equal(New Vector3(-206, -1019, 30), Player.Position)
        Run("at 90 -1700 30", "train on", "tick")
        AssertShows("rectangle at 50,60 size 400,115")
    End Sub

    <Fact>
    Public Sub SettingsFallBackToLAndToTheDefaultPosition()
        ' The custom key is enabled and set to Home, yet the expectation is that L still opens the
        ' board.
        StartWith("DISPLAYX=13 DISPLAYY=13 ENABLECUSTOMDISPLAYKEY=True CUSTOMDISPLAYKEY=Home")
        Run("at 102 -1712 30", "key L", "tick", "up L", "tick")
        AssertShows("text ""Davis""")

        ' A non-numeric X and an empty Y both end at the default 13,13.
        StartWith("DISPLAYX=left DISPLAYY=")
        Run("at 90 -1700 30", "train on", "tick 2")
        AssertShows("rectangle at 13,13 size 400,115")
    End Sub

    <Fact>
    Public Sub PlatformBoardTogglesNearAPlatformOnly()
        Run("at 102 -1712 30", "press Context", "tick")
        ' Nothing shows on the tick that reads the press.
        Assert.Empty(Frame.Screen)
        Run("tick")
        AssertShows("texture .\scripts\EnhancedMetro\Images\LST_Logo.png at 183,17", "text ""Davis"" at 213,79", "text ""M"" at 69,127",
                    "text ""Pillbox South"" at 125,140", "text ""LSIA Terminal 4"" at 269,140", "text ""Terminal"" at 269,180 scale 0.5 color 255,255,0,0")
        ' A press two ticks after the board opened leaves it up; the press after four further
        ' ticks closes it.
        Run("press Context", "tick 2")
        AssertShows("text ""Davis""")
        Run("tick 4", "press Context", "tick 2")
        Assert.Empty(Frame.Screen)

        ' Far from every platform, the press opens nothing.
        Run("at 0 0 0", "tick 4", "press Context", "tick 2")
        Assert.Empty(Frame.Screen)
        Run("at -300 -354 10", "tick 4", "press Context", "tick 2")
        AssertShows("text ""Platform""", "text ""2"" at 69,127", "text ""Southbound""", "text ""LSIA Terminal 4"" at 269,140")
    End Sub

    <Fact>
    Public Sub InTrainBoardWelcomesThenListsTheNextStops()
        Run("at 90 -1700 30", "train on", "tick")
        AssertShows("text ""Welcome to""", "text ""Los Santos Transit By Metro""")
        Run("tick")
        ' Upcoming stops fill rows 20 apart, going up from y 153 to 133, 113 and 93.
        AssertShows("text ""LSIA Terminal 4"" at 269,38", "text ""Pillbox South"" at 125,153", "text ""Little Seoul"" at 125,133",
                    "text ""Del Perro"" at 125,113", "text ""Portola Drive"" at 125,93")
        ' At the next station, its following stop takes the first row.
        Run("at -206 -1019 30", "tick")
        AssertShows("text ""Little Seoul"" at 125,153")

        Host.Program.Start()
        Run("at -560 -1320 27", "train on", "tick 2")
        AssertShows("text ""LSIA Terminal 4"" at 125,133")
        ' Near the end of the line only two rows at x 125 remain, with LSIA Terminal 4 second.
        Assert.Equal(2, Frame.Screen.Where(Function(line) line.Contains(" at 125,")).Count())
    End Sub

    <Fact>
    Public Sub NextStopStaysUnknownWithinReachOfBothPlatforms()
        Run("at 102 -1712 30", "train on", "tick 3")
        AssertShows("text ""Welcome to""")
        ' Three ticks in, the welcome screen is still up and no next stop has appeared.
        Assert.False(Shows("text ""Next Stop"""))
    End Sub

    <Fact>
    Public Sub StationIndexWrapsFromDavis2ToDavis1()
        Run("at 140 -1760 30", "train on", "tick 2")
        ' From this spot the first row is Davis, which follows the last stop.
        AssertShows("text ""Davis"" at 125,153")
        Assert.Equal(100, Game.Player.Money)
        Run("at 0 -1500 30", "tick")
        ' Moving off charges the fare of 2: 100 becomes 98.
        Assert.Equal(98, Game.Player.Money)
    End Sub

    <Fact>
    Public Sub FareIsTakenOnceARide()
        Run("at 90 -1700 30", "train on", "tick 2")
        Assert.Equal(100, Game.Player.Money)
        Run("at -100 -1300 30", "tick")
        Assert.Equal(98, Game.Player.Money)
        ' Later stations in the same ride take no further money.
        Run("at -206 -1019 30", "tick", "at -400 -800 20", "tick")
        Assert.Equal(98, Game.Player.Money)
    End Sub

    <Fact>
    Public Sub BicycleRidesAlongAndLandsAheadOfThePlayer()
        Run("bike 95 -1700 30", "at 90 -1700 30", "train on", "tick")
        Dim bike = Player.LastVehicle
        ' A bicycle 5 units from the player when boarding is moved to 0,0,30 and made persistent.
        Assert.Equal(New Vector3(0, 0, 30), bike.Position)
        Assert.True(bike.IsPersistent)
        Run("tick", "at -206 -1019 30", "tick", "at -525 -668 12 90", "train off", "tick 40")
        ' After leaving the train at -525,-668,12 with heading 90 and 40 ticks, the bicycle is 2
        ' units lower in X, at the player's heading.
        Assert.Equal(New Vector3(-527, -668, 12), bike.Position)
        Assert.Equal(90, bike.Heading)

        Host.Program.Start()
        Run("bike 110 -1700 30", "at 90 -1700 30", "train on", "tick")
        ' A bicycle 20 units away is left where it was.
        Assert.Equal(New Vector3(110, -1700, 30), Player.LastVehicle.Position)
    End Sub

    <Fact>
    Public Sub SkipFromTheTrainStaysWithinTheRun()
        ' Context opens the choice from the train; one left press and two right presses then pick
        ' the stop that Select jumps to.
        Run("at 90 -1700 30", "train on", "tick 2", "at -100 -1300 30", "tick", "press Context", "tick",
            "press PhoneLeft", "tick", "press PhoneRight", "tick", "press PhoneRight", "tick", "press PhoneSelect", "tick")
        Assert.Equal(New Vector3(-1359, -441, 15), Player.Position)
        Assert.Equal(120, Player.Heading)
        Assert.False(Player.IsInTrain)

        Host.Program.Start()
        Run("at 90 -1700 30", "train on", "tick 2", "at -100 -1300 30", "tick", "press Context", "tick")
        ' Nine right presses still end at the position below, which the test name takes as staying
        ' within the run.
        For presses = 1 To 9
            Run("press PhoneRight", "tick")
        Next
        Run("press PhoneSelect", "tick")
        Assert.Equal(New Vector3(-1105, -2733, -7), Player.Position)
    End Sub

    <Fact>
    Public Sub SkipWaitingPicksDirectionThenStationAndCharges()
        ' Phone opens the prompt; the first right press and Select choose a direction, the second
        ' right press and Select choose a station.
        Run("at -300 -354 10", "press Context", "tick 2", "press Phone", "tick", "press PhoneRight", "tick",
            "press PhoneSelect", "tick", "press PhoneRight", "tick", "press PhoneSelect", "tick")
        Assert.Equal(New Vector3(-550, -1297, 27), Player.Position)
        Assert.Equal(245, Player.Heading)
        ' The jump costs the fare of 2.
        Assert.Equal(98, Game.Player.Money)
        Run("tick")
        ' After the jump the board is gone.
        Assert.Empty(Frame.Screen)

        Host.Program.Start()
        Run("at 102 -1712 30", "press Context", "tick 2", "press Phone", "tick", "press PhoneSelect", "tick")
        ' From Davis one Select after Phone is enough to move the player.
        Assert.Equal(New Vector3(-206, -1019, 30), Player.Position)

        ' Select does nothing until the prompt is open, and walking away forgets a half-made choice.
        Host.Program.Start()
        Run("at -300 -354 10", "press Context", "tick 2", "press PhoneSelect", "tick", "press PhoneSelect", "tick")
        ' Without Phone first, Select moves nothing and costs nothing.
        Assert.Equal(New Vector3(-300, -354, 10), Player.Position)
        Assert.Equal(100, Game.Player.Money)
        Run("press Phone", "tick", "press PhoneSelect", "tick", "at 0 0 0", "tick", "at -206 -1019 30", "tick 4", "press Context", "tick 2",
            "press Phone", "tick", "press PhoneSelect", "tick", "press PhoneSelect", "tick")
        ' After walking away and opening a new prompt at another platform, two Selects start a
        ' fresh choice and land here.
        Assert.Equal(New Vector3(129, -1740, 30), Player.Position)
    End Sub
End Class
