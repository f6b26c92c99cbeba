' Tracks a player riding the game's metro and builds the ride features on that state: the fare,
' carrying a bicycle, teleporting ahead to a station, and two on-screen boards. Update runs on
' every tick and loads settings on the first one. It then calls the helpers in a fixed order, so
' each reads the IsInMetro, NextStationIndex, IsKnownNextStationIndex and Timer values left by the
' calls before it. Stations are addressed by index 0–19 through NextStation: indices 0–9 run
' toward LSIA Terminal 4, 10–19 run back toward Davis, and 9 and 19 are the terminals. SkipTrack,
' SkipWaiting, MetroDisplay and the toggle in Update share the hint, selection and board flags.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

''' <summary>
''' Tick-driven script that tracks the ride (IsInMetro, NextStationIndex) and uses it for the fare,
''' carrying a bike, skipping to a station and both boards. All state lives in instance fields
''' that the methods share.
''' </summary>
Public Class EnhancedMetro
    Inherits Script
    ''' <summary>
    ''' Platform positions in route order. The fields ending in 1 (Davis1 to LSIA1) are indices 0–9,
    ''' and those ending in 2 (LSIA2 to Davis2) are indices 10–19, so each station has one position
    ''' per run. NextStation, StationName and StationSpawnHeading match these exact values, so no
    ''' two fields may hold the same position.
    ''' </summary>
    Public Davis1 As Vector3 = New Vector3(102.0F, -1712.0F, 30.0F)
    Public Pillbox1 As Vector3 = New Vector3(-206.0F, -1019.0F, 30.0F)
    Public LittleSeoul1 As Vector3 = New Vector3(-525.0F, -668.0F, 12.0F)
    Public DelPerro1 As Vector3 = New Vector3(-1359.0F, -441.0F, 15.0F)
    Public PortolaDr1 As Vector3 = New Vector3(-793.0F, -130.0F, 20.0F)
    Public Burton1 As Vector3 = New Vector3(-300.0F, -354.0F, 10.0F)
    Public Strawberry1 As Vector3 = New Vector3(249.0F, -1201.0F, 39.0F)
    Public PuertoDelSol1 As Vector3 = New Vector3(-550.0F, -1297.0F, 27.0F)
    Public LSIAParking1 As Vector3 = New Vector3(-898.0F, -2343.0F, -12.0F)
    Public LSIA1 As Vector3 = New Vector3(-1105.0F, -2733.0F, -7.0F)
    Public LSIA2 As Vector3 = New Vector3(-1061.0F, -2698.0F, -7.0F)
    Public LSIAParking2 As Vector3 = New Vector3(-869.0F, -2296.0F, -11.0F)
    Public PuertoDelSol2 As Vector3 = New Vector3(-532.0F, -1269.0F, 27.0F)
    Public Strawberry2 As Vector3 = New Vector3(284.0F, -1208.0F, 39.0F)
    Public Burton2 As Vector3 = New Vector3(-289.0F, -302.0F, 10.0F)
    Public PortolaDr2 As Vector3 = New Vector3(-843.0F, -147.0F, 20.0F)
    Public DelPerro2 As Vector3 = New Vector3(-1342.0F, -492.0F, 15.0F)
    Public LittleSeoul2 As Vector3 = New Vector3(-471.0F, -678.0F, 12.0F)
    Public Pillbox2 As Vector3 = New Vector3(-222.0F, -1049.0F, 30.0F)
    Public Davis2 As Vector3 = New Vector3(129.0F, -1740.0F, 30.0F)
    ''' <summary>
    ''' Set by MetroFare once the ride's fare is taken. It is cleared only after the next-station
    ''' index becomes unknown, so each ride is charged once.
    ''' </summary>
    Public FarePayed As Boolean = False
    Public SettingsLoaded As Boolean
    ''' <summary>
    ''' Most recent bicycle the player used. SaveBike keeps it after they step off, so
    ''' AttachDettachBike can move it when they board.
    ''' </summary>
    Public LastBike As Vehicle
    Public BikeAttached As Boolean = False
    ''' <summary>
    ''' Radius in world units used by IsNear. Station resolution, index advance, leaving the metro,
    ''' skip availability and fare timing all depend on it.
    ''' </summary>
    Public NearDistance As Integer = 50
    ''' <summary>
    ''' False until GetNextStationIndex resolves the player's position to a single platform. While
    ''' it is false, the fare, SkipTrack and the in-train board do not use NextStationIndex.
    ''' </summary>
    Public IsKnownNextStationIndex As Boolean = False
    ''' <summary>
    ''' Index 0–19 of the next platform on the route. UpdateNextStationIndex advances it when the
    ''' player comes within NearDistance of that platform.
    ''' </summary>
    Public NextStationIndex As Integer = 0
    ''' <summary>
    ''' True once the current help message has been posted. Any code that changes what the hint
    ''' should say sets it back to false, so the next call posts the new text. SkipTrack and
    ''' SkipWaiting share this flag.
    ''' </summary>
    Public Hinted As Boolean = False
    ''' <summary>
    ''' True while SkipTrack's in-train station picker is open.
    ''' </summary>
    Public ShowSkipTrackHint = False
    ''' <summary>
    ''' True while SkipWaiting's prompt on the station board is open, from the direction choice
    ''' onward.
    ''' </summary>
    Public ShowSkipWaitingHint = False
    ''' <summary>
    ''' True once SkipWaiting has moved from choosing a direction to choosing a station.
    ''' </summary>
    Public ShowSkipTrackWHint = False
    Public ShowDisplay As Boolean = False
    ''' <summary>
    ''' StationIndex1 and StationIndex2 hold the first and second platforms MetroDisplay found
    ''' within DisplayRadius, in index order. StationIndex is the platform SkipWaiting picks from,
    ''' and its picker never goes below StationIndex + 1.
    ''' </summary>
    Public StationIndex1 As Short = 0
    Public StationIndex2 As Short = 0
    Public StationIndex As Short = 0
    Public IsInMetro As Boolean = False
    ''' <summary>
    ''' Station highlighted by either picker; a teleport passes it to NextStation.
    ''' </summary>
    Public ChoosenStationIndex As Integer = 0
    ''' <summary>
    ''' Direction choice in SkipWaiting: true shows direction 1, Davis, and false shows direction 2,
    ''' LSIA Terminal 4. SkipWaiting turns it into a platform by comparing StationIndex1 with 10.
    ''' </summary>
    Public IsChoosenFirstDirection As Boolean = True
    ''' <summary>
    ''' Tick counter, incremented once per Update. It counts ticks, not milliseconds, so the 5000
    ''' limit in UpdateIsKnownNextStationIndex is 5000 ticks.
    ''' </summary>
    Public Timer As Integer = 0
    ''' <summary>
    ''' Value of Timer when the player was first seen out of the metro; 0 means no countdown is
    ''' running.
    ''' </summary>
    Public TimerSet As Integer = 0
    Public Interval1 As Integer = 0
    ''' <summary>
    ''' Debounce for the board toggle in Update. Each toggle clears it, and it is set again when
    ''' Timer reaches a multiple of 4.
    ''' </summary>
    Public CanToggleDisplay As Boolean = True
    ''' <summary>
    ''' Whether the player has asked for the station board. Update calls MetroDisplay only while it
    ''' is true, and MetroDisplay, MetroDisplayInMetro, a SkipWaiting teleport and the toggle all
    ''' clear it.
    ''' </summary>
    Public DisplayMD As Boolean = False
    ''' <summary>
    ''' Gates the settings reads, both boards and SkipWaiting. It starts true and nothing shown
    ''' changes it.
    ''' </summary>
    Public IsPremuim As Boolean = True
    ''' <summary>
    ''' Distance in world units within which MetroDisplay lists a platform on the station board.
    ''' </summary>
    Public DisplayRadius As Short = 90
    ''' <summary>
    ''' Top-left screen position of both boards. Every rectangle and text is drawn at an offset from
    ''' this point, and LoadSettings can override both values.
    ''' </summary>
    Public DisplayX As Integer = 13
    Public DisplayY As Integer = 13
    ''' <summary>
    ''' When false, the board toggle and the skip-waiting prompt use the game's Context and Phone
    ''' controls. When true, the matching custom key is polled with IsKeyPressed instead.
    ''' </summary>
    Public EnableCustomDisplayKey As Boolean = False
    Public CustomDisplayKey As Keys = Keys.D
    Public EnableCustomSkipWaitingKey As Boolean = False
    Public CustomSkipWaitingKey As Keys = Keys.F
    ''' <summary>
    ''' The same twenty positions in index order. Instance initializers run in declaration order, so
    ''' the station fields above are already set when this list is built. GetNextStationIndex scans
    ''' it.
    ''' </summary>
    Public AllStations As List(Of Vector3) = New List(Of Vector3) From {Davis1, Pillbox1, LittleSeoul1, DelPerro1, PortolaDr1, Burton1, Strawberry1, PuertoDelSol1, LSIAParking1, LSIA1, LSIA2, LSIAParking2, PuertoDelSol2, Strawberry2, Burton2, PortolaDr2, DelPerro2, LittleSeoul2, Pillbox2, Davis2}

    ''' <summary>
    ''' True when the vehicle's speed is below 0.1.
    ''' </summary>
    Public Function IsStopped(Metro As Vehicle) As Boolean
        If Metro.Speed < 0.1 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Straight-line distance from the player, with the bound inclusive: a player exactly 50 units
    ''' away counts as near.
    ''' </summary>
    Public Function IsNear(Station As Vector3) As Boolean
        If Game.Player.Character.Position.DistanceTo(Station) <= NearDistance Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Indices 9 (LSIA1) and 19 (Davis2) end the two runs. Callers step an index upward until this
    ''' returns true, and every index from 0 to 19 reaches 9 or 19 that way.
    ''' </summary>
    Public Function IsTerminal(StationIndex As Integer) As Boolean
        If StationIndex = 9 Or StationIndex = 19 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Heading in degrees given to the player after a teleport to Station. The match is on the
    ''' exact position, and any position not listed yields 0.
    ''' </summary>
    Public Function StationSpawnHeading(Station As Vector3) As Integer
        Select Case Station
            Case Davis1
                Return 140
            Case Pillbox1
                Return 60
            Case LittleSeoul1
                Return 180
            Case DelPerro1
                Return 120
            Case PortolaDr1
                Return 30
            Case Burton1
                Return 270
            Case Strawberry1
                Return 180
            Case PuertoDelSol1
                Return 245
            Case LSIAParking1
                Return 250
            Case LSIA1
                Return 230
            Case LSIA2
                Return 50
            Case LSIAParking2
                Return 70
            Case PuertoDelSol2
                Return 65
            Case Strawberry2
                Return 0
            Case Burton2
                Return 90
            Case PortolaDr2
                Return 210
            Case DelPerro2
                Return 300
            Case LittleSeoul2
                Return 0
            Case Pillbox2
                Return 250
            Case Davis2
                Return 330
            Case Else
                Return 0
        End Select
    End Function
    ''' <summary>
    ''' Display name looked up by exact position. Both platforms of a station share one name, and
    ''' any other position yields Metro Stop.
    ''' </summary>
    Public Function StationName(Station As Vector3) As String
        Select Case Station
            Case Davis1
                Return "Davis"
            Case Pillbox1
                Return "Pillbox South"
            Case LittleSeoul1
                Return "Little Seoul"
            Case DelPerro1
                Return "Del Perro"
            Case PortolaDr1
                Return "Portola Drive"
            Case Burton1
                Return "Burton"
            Case Strawberry1
                Return "Strawberry"
            Case PuertoDelSol1
                Return "Puerto Del Sol"
            Case LSIAParking1
                Return "LSIA Parking"
            Case LSIA1
                Return "LSIA Terminal 4"
            Case LSIA2
                Return "LSIA Terminal 4"
            Case LSIAParking2
                Return "LSIA Parking"
            Case PuertoDelSol2
                Return "Puerto Del Sol"
            Case Strawberry2
                Return "Strawberry"
            Case Burton2
                Return "Burton"
            Case PortolaDr2
                Return "Portola Drive"
            Case DelPerro2
                Return "Del Perro"
            Case LittleSeoul2
                Return "Little Seoul"
            Case Pillbox2
                Return "Pillbox South"
            Case Davis2
                Return "Davis"
            Case Else
                Return "Metro Stop"
        End Select
    End Function
    ''' <summary>
    ''' Maps a route index to its platform position and is the one place that defines route order.
    ''' Any index outside 0–19 falls back to Davis1; for example, 20 gives the same position as 0.
    ''' </summary>
    Public Function NextStation(NextStationIndex As Integer) As Vector3
        Select Case NextStationIndex
            Case 0
                Return Davis1
            Case 1
                Return Pillbox1
            Case 2
                Return LittleSeoul1
            Case 3
                Return DelPerro1
            Case 4
                Return PortolaDr1
            Case 5
                Return Burton1
            Case 6
                Return Strawberry1
            Case 7
                Return PuertoDelSol1
            Case 8
                Return LSIAParking1
            Case 9
                Return LSIA1
            Case 10
                Return LSIA2
            Case 11
                Return LSIAParking2
            Case 12
                Return PuertoDelSol2
            Case 13
                Return Strawberry2
            Case 14
                Return Burton2
            Case 15
                Return PortolaDr2
            Case 16
                Return DelPerro2
            Case 17
                Return LittleSeoul2
            Case 18
                Return Pillbox2
            Case 19
                Return Davis2
            Case Else
                Return Davis1
        End Select
    End Function
    ''' <summary>
    ''' The platform before NextStationIndex, which is the one just left, wrapping 0 back to 19.
    ''' Next 5 gives 4 (Portola Drive), and next 0 gives 19 (Davis2).
    ''' </summary>
    Public Function CurrentStationIndex(NextStationIndex As Integer) As Integer
        If NextStationIndex <> 0 Then
            Return NextStationIndex - 1
        Else
            Return 19
        End If
    End Function
    ''' <summary>
    ''' Reads the SETTINGS section of the script's settings. Update calls it while SettingsLoaded is
    ''' false. It sets that flag even when IsPremuim is false and nothing is read, so it never runs
    ''' twice.
    ''' </summary>
    Public Sub LoadSettings()
        Dim valueS As String = ""
        If IsPremuim = True Then
            ' A missing value or one that isn't a number keeps the current position.
            valueS = Me.Settings.GetValue("SETTINGS", "DISPLAYX")
            If IsNumeric(valueS) Then
                DisplayX = CType(valueS, Integer)
            End If

            valueS = Me.Settings.GetValue("SETTINGS", "DISPLAYY")
            If IsNumeric(valueS) Then
                DisplayY = CType(valueS, Integer)
            End If

            ' Only the values True and False change the flag; any other value keeps the current
            ' one.
            valueS = Me.Settings.GetValue("SETTINGS", "ENABLECUSTOMDISPLAYKEY")
            If valueS = "True" Then
                EnableCustomDisplayKey = True
            End If
            If valueS = "False" Then
                EnableCustomDisplayKey = False
            End If

            ' Letters and F1 to F12 map to the key of the same name, and the digits 0–9 map to
            ' D0–D9. Any other value sets L rather than keeping the field's default of D.
            valueS = Me.Settings.GetValue("SETTINGS", "CUSTOMDISPLAYKEY")
            Select Case valueS
                Case "A"
                    CustomDisplayKey = Keys.A
                Case "B"
                    CustomDisplayKey = Keys.B
                Case "C"
                    CustomDisplayKey = Keys.C
                Case "D"
                    CustomDisplayKey = Keys.D
                Case "E"
                    CustomDisplayKey = Keys.E
                Case "F"
                    CustomDisplayKey = Keys.F
                Case "G"
                    CustomDisplayKey = Keys.G
                Case "H"
                    CustomDisplayKey = Keys.H
                Case "I"
                    CustomDisplayKey = Keys.I
                Case "J"
                    CustomDisplayKey = Keys.J
                Case "K"
                    CustomDisplayKey = Keys.K
                Case "L"
                    CustomDisplayKey = Keys.L
                Case "M"
                    CustomDisplayKey = Keys.M
                Case "N"
                    CustomDisplayKey = Keys.N
                Case "O"
                    CustomDisplayKey = Keys.O
                Case "P"
                    CustomDisplayKey = Keys.P
                Case "Q"
                    CustomDisplayKey = Keys.Q
                Case "R"
                    CustomDisplayKey = Keys.R
                Case "S"
                    CustomDisplayKey = Keys.S
                Case "T"
                    CustomDisplayKey = Keys.T
                Case "U"
                    CustomDisplayKey = Keys.U
                Case "V"
                    CustomDisplayKey = Keys.V
                Case "W"
                    CustomDisplayKey = Keys.W
                Case "X"
                    CustomDisplayKey = Keys.X
                Case "Y"
                    CustomDisplayKey = Keys.Y
                Case "Z"
                    CustomDisplayKey = Keys.Z
                Case "F1"
                    CustomDisplayKey = Keys.F1
                Case "F2"
                    CustomDisplayKey = Keys.F2
                Case "F3"
                    CustomDisplayKey = Keys.F3
                Case "F4"
                    CustomDisplayKey = Keys.F4
                Case "F5"
                    CustomDisplayKey = Keys.F5
                Case "F6"
                    CustomDisplayKey = Keys.F6
                Case "F7"
                    CustomDisplayKey = Keys.F7
                Case "F8"
                    CustomDisplayKey = Keys.F8
                Case "F9"
                    CustomDisplayKey = Keys.F9
                Case "F10"
                    CustomDisplayKey = Keys.F10
                Case "F11"
                    CustomDisplayKey = Keys.F11
                Case "F12"
                    CustomDisplayKey = Keys.F12
                Case "1"
                    CustomDisplayKey = Keys.D1
                Case "2"
                    CustomDisplayKey = Keys.D2
                Case "3"
                    CustomDisplayKey = Keys.D3
                Case "4"
                    CustomDisplayKey = Keys.D4
                Case "5"
                    CustomDisplayKey = Keys.D5
                Case "6"
                    CustomDisplayKey = Keys.D6
                Case "7"
                    CustomDisplayKey = Keys.D7
                Case "8"
                    CustomDisplayKey = Keys.D8
                Case "9"
                    CustomDisplayKey = Keys.D9
                Case "0"
                    CustomDisplayKey = Keys.D0
                Case Else
                    CustomDisplayKey = Keys.L
            End Select

            ' Same True/False rule as ENABLECUSTOMDISPLAYKEY.
            valueS = Me.Settings.GetValue("SETTINGS", "ENABLECUSTOMSKIPWAITINGKEY")
            If valueS = "True" Then
                EnableCustomSkipWaitingKey = True
            End If
            If valueS = "False" Then
                EnableCustomSkipWaitingKey = False
            End If

            ' Same mapping as CUSTOMDISPLAYKEY. An unlisted value sets L, not the field's default
            ' of F.
            valueS = Me.Settings.GetValue("SETTINGS", "CUSTOMSKIPWAITINGKEY")
            Select Case valueS
                Case "A"
                    CustomSkipWaitingKey = Keys.A
                Case "B"
                    CustomSkipWaitingKey = Keys.B
                Case "C"
                    CustomSkipWaitingKey = Keys.C
                Case "D"
                    CustomSkipWaitingKey = Keys.D
                Case "E"
                    CustomSkipWaitingKey = Keys.E
                Case "F"
                    CustomSkipWaitingKey = Keys.F
                Case "G"
                    CustomSkipWaitingKey = Keys.G
                Case "H"
                    CustomSkipWaitingKey = Keys.H
                Case "I"
                    CustomSkipWaitingKey = Keys.I
                Case "J"
                    CustomSkipWaitingKey = Keys.J
                Case "K"
                    CustomSkipWaitingKey = Keys.K
                Case "L"
                    CustomSkipWaitingKey = Keys.L
                Case "M"
                    CustomSkipWaitingKey = Keys.M
                Case "N"
                    CustomSkipWaitingKey = Keys.N
                Case "O"
                    CustomSkipWaitingKey = Keys.O
                Case "P"
                    CustomSkipWaitingKey = Keys.P
                Case "Q"
                    CustomSkipWaitingKey = Keys.Q
                Case "R"
                    CustomSkipWaitingKey = Keys.R
                Case "S"
                    CustomSkipWaitingKey = Keys.S
                Case "T"
                    CustomSkipWaitingKey = Keys.T
                Case "U"
                    CustomSkipWaitingKey = Keys.U
                Case "V"
                    CustomSkipWaitingKey = Keys.V
                Case "W"
                    CustomSkipWaitingKey = Keys.W
                Case "X"
                    CustomSkipWaitingKey = Keys.X
                Case "Y"
                    CustomSkipWaitingKey = Keys.Y
                Case "Z"
                    CustomSkipWaitingKey = Keys.Z
                Case "F1"
                    CustomSkipWaitingKey = Keys.F1
                Case "F2"
                    CustomSkipWaitingKey = Keys.F2
                Case "F3"
                    CustomSkipWaitingKey = Keys.F3
                Case "F4"
                    CustomSkipWaitingKey = Keys.F4
                Case "F5"
                    CustomSkipWaitingKey = Keys.F5
                Case "F6"
                    CustomSkipWaitingKey = Keys.F6
                Case "F7"
                    CustomSkipWaitingKey = Keys.F7
                Case "F8"
                    CustomSkipWaitingKey = Keys.F8
                Case "F9"
                    CustomSkipWaitingKey = Keys.F9
                Case "F10"
                    CustomSkipWaitingKey = Keys.F10
                Case "F11"
                    CustomSkipWaitingKey = Keys.F11
                Case "F12"
                    CustomSkipWaitingKey = Keys.F12
                Case "1"
                    CustomSkipWaitingKey = Keys.D1
                Case "2"
                    CustomSkipWaitingKey = Keys.D2
                Case "3"
                    CustomSkipWaitingKey = Keys.D3
                Case "4"
                    CustomSkipWaitingKey = Keys.D4
                Case "5"
                    CustomSkipWaitingKey = Keys.D5
                Case "6"
                    CustomSkipWaitingKey = Keys.D6
                Case "7"
                    CustomSkipWaitingKey = Keys.D7
                Case "8"
                    CustomSkipWaitingKey = Keys.D8
                Case "9"
                    CustomSkipWaitingKey = Keys.D9
                Case "0"
                    CustomSkipWaitingKey = Keys.D0
                Case Else
                    CustomSkipWaitingKey = Keys.L
            End Select
        End If

        SettingsLoaded = True
    End Sub

    ''' <summary>
    ''' Resolves the route position from where the player stands. It counts platforms within
    ''' NearDistance, flipping NearOnly on each hit, so one nearby platform resolves, two cancel
    ''' out, and a third resolves to that third one. Standing on Davis1, Davis2 is about 39 units
    ''' away, so both count and the index stays unknown until only one is in range.
    ''' </summary>
    Public Sub GetNextStationIndex()
        Dim NearOnly As Boolean = False
        Dim NearStation As Vector3 = New Vector3()
        For Each Station In AllStations
            If IsNear(Station) = True Then
                If NearOnly = False Then
                    NearStation = Station
                    NearOnly = True
                Else
                    NearOnly = False
                End If
            End If
        Next
        ' Sets the index to the nearby platform itself, not the one after it. On the next tick
        ' UpdateNextStationIndex finds the player near that platform and advances to the following
        ' one.
        If NearOnly = True Then
            ' Positions are distinct, so at most one index matches.
            For i As Short = 0 To 19
                If NextStation(i) = NearStation Then
                    NextStationIndex = i
                End If
            Next
            IsKnownNextStationIndex = True
        End If
    End Sub
    ''' <summary>
    ''' Advances once per arrival. When the player comes within NearDistance of the expected
    ''' platform, the index moves on by one step per tick and wraps from 19 to 0. For example,
    ''' nearing Davis2 at 19 makes Davis1 (0) the next stop.
    ''' </summary>
    Public Sub UpdateNextStationIndex()
        If IsKnownNextStationIndex = True Then
            If IsNear(NextStation(NextStationIndex)) = True Then
                NextStationIndex = NextStationIndex + 1
                If NextStationIndex > 19 Then
                    NextStationIndex = 0
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Enters the ride as soon as the player is in a train. To leave, the player must be off the
    ''' train and, once the index is known, also near the next platform or the one just left.
    ''' Stepping off elsewhere therefore keeps IsInMetro true. While the index is unknown, this
    ''' retries GetNextStationIndex on every tick.
    ''' </summary>
    Public Sub UpdateIsInMetro()
        If IsInMetro = True Then
            If IsKnownNextStationIndex = False Then
                GetNextStationIndex()
                If Not Game.Player.Character.IsInTrain Then
                    If IsInMetro = True Then
                        IsInMetro = False
                    End If
                End If
            Else
                If IsNear(NextStation(NextStationIndex)) = True Or IsNear(NextStation(CurrentStationIndex(NextStationIndex))) = True Then
                    If Not Game.Player.Character.IsInTrain Then
                        If IsInMetro = True Then
                            IsInMetro = False
                        End If
                    End If
                End If
            End If
        Else
            If Game.Player.Character.IsInTrain Then
                If IsInMetro = False Then
                    IsInMetro = True
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Forgets the index once the player has been out of the metro for more than 5000 ticks. The
    ''' first tick out stamps TimerSet with Timer, and boarding again resets TimerSet to 0, which
    ''' cancels the countdown. For example, a stamp of 1200 clears the index at Timer 6201, which
    ''' also lets MetroFare clear FarePayed for the next ride.
    ''' </summary>
    Public Sub UpdateIsKnownNextStationIndex()
        If IsInMetro = False Then
            If TimerSet = 0 Then
                TimerSet = Timer
            End If
            If Timer - TimerSet > 5000 Then
                IsKnownNextStationIndex = False
                TimerSet = 0
            End If
        Else
            If Not TimerSet = 0 Then
                TimerSet = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' In-train station picker, offered only while the index is known and the player is away from
    ''' both the next platform and the one just left. Context opens it at NextStationIndex. Right or
    ''' sniper zoom steps forward until the terminal, and left or select weapon steps back no
    ''' further than NextStationIndex, so with next 5 the choices are 5 to 9. Phone select teleports
    ''' without a charge.
    ''' </summary>
    Public Sub SkipTrack()
        If IsInMetro = True Then
            If IsKnownNextStationIndex = False Then
            Else
                If IsNear(NextStation(NextStationIndex)) = False And IsNear(NextStation(CurrentStationIndex(NextStationIndex))) = False Then
                    If ShowSkipTrackHint = False Then
                        If Hinted = False Then
                            DisplayHelpTextThisFrame("Press ~INPUT_CONTEXT~ to skip to a station.")
                            Hinted = True
                        End If
                    Else
                        If Hinted = False Then
                            DisplayHelpTextThisFrame("Use phone keys. Selected station: " & StationName(NextStation(ChoosenStationIndex)))
                            Hinted = True
                        End If
                    End If

                    If Game.IsControlJustPressed(2, GTA.Control.Context) Then
                        If ShowSkipTrackHint = False Then
                            ChoosenStationIndex = NextStationIndex
                            ShowSkipTrackHint = True
                            Hinted = False
                        End If
                    End If
                    ' Each Wait pauses this script, so no other helper runs during the nine
                    ' seconds of waits. Clearing IsKnownNextStationIndex, IsInMetro and TimerSet
                    ' makes the following ticks re-resolve the position: the in-train board and
                    ' the fare start over, and any later countdown starts fresh.
                    If Game.IsControlJustPressed(2, GTA.Control.PhoneSelect) Then
                        If ShowSkipTrackHint = True Then
                            Game.FadeScreenOut(500)
                            Script.Wait(1000)
                            Game.Player.Character.Position = New Vector3(0, 0, 300)
                            Script.Wait(3000)
                            Game.Player.Character.Position = NextStation(ChoosenStationIndex)
                            Game.Player.Character.Heading = StationSpawnHeading(NextStation(ChoosenStationIndex))
                            IsKnownNextStationIndex = False
                            IsInMetro = False
                            TimerSet = 0
                            Script.Wait(5000)
                            Game.FadeScreenIn(500)
                        End If
                    End If
                    If Game.IsControlJustPressed(2, GTA.Control.SniperZoom) Or Game.IsControlJustPressed(2, GTA.Control.PhoneRight) Then
                        If ShowSkipTrackHint = True Then
                            If Not IsTerminal(ChoosenStationIndex) Then
                                ChoosenStationIndex = ChoosenStationIndex + 1
                            End If
                            Hinted = False
                        End If
                    End If
                    If Game.IsControlJustPressed(2, GTA.Control.SelectWeapon) Or Game.IsControlJustPressed(2, GTA.Control.PhoneLeft) Then
                        If ShowSkipTrackHint = True Then
                            If Not ChoosenStationIndex = NextStationIndex Then
                                ChoosenStationIndex = ChoosenStationIndex - 1
                            End If
                            Hinted = False
                        End If
                    End If
                Else
                    ' Near a platform the picker closes and the hint resets, so it can be opened
                    ' again between the next two stations.
                    If Hinted = True Then
                        Hinted = False
                    End If
                    If ShowSkipTrackHint = True Then
                        ShowSkipTrackHint = False
                    End If
                End If
            End If
        Else
            ' Outside the metro the picker and hint get the same reset.
            If Hinted = True Then
                Hinted = False
            End If
            If ShowSkipTrackHint = True Then
                ShowSkipTrackHint = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Teleport prompt on the station board, called by MetroDisplay on every frame the board is
    ''' shown. It moves through three states: closed, choosing a direction (ShowSkipWaitingHint),
    ''' and choosing a station (ShowSkipTrackWHint). Through Hinted it posts one help message per
    ''' state change. A completed teleport charges 2, the same amount as MetroFare.
    ''' </summary>
    Public Sub SkipWaiting()
        If ShowSkipWaitingHint = False Then
            If Hinted = False Then
                If EnableCustomSkipWaitingKey = False Then
                    DisplayHelpTextThisFrame("Press ~INPUT_PHONE~ to skip waiting.")
                Else
                    DisplayHelpTextThisFrame("Press " + CustomSkipWaitingKey.ToString + " to skip waiting.")
                End If
                Hinted = True
            End If
        Else
            If Hinted = False Then
                If ShowSkipTrackWHint = False Then
                    If IsChoosenFirstDirection = True Then
                        DisplayHelpTextThisFrame("Use phone keys. Selected direction: 1, Davis")
                    Else
                        DisplayHelpTextThisFrame("Use phone keys. Selected direction: 2, LSIA Terminal 4")
                    End If
                    Hinted = True
                Else
                    DisplayHelpTextThisFrame("Use phone keys. Selected station: " & StationName(NextStation(ChoosenStationIndex)))
                    Hinted = True
                End If
            End If
        End If

        ' Opens the prompt at direction 1. When one of the two listed platforms is a terminal, the
        ' direction step is skipped and picking starts from the other platform. At Davis the
        ' platforms are 0 and 19; 19 is a terminal, so picking starts at 1, Pillbox South, from
        ' platform 0. The custom key is read as held, but it only opens a closed prompt.
        If (Game.IsControlJustPressed(2, GTA.Control.Phone) And Not EnableCustomSkipWaitingKey) Or (Game.IsKeyPressed(CustomSkipWaitingKey) And EnableCustomSkipWaitingKey) Then
            If ShowSkipWaitingHint = False Then
                ShowSkipWaitingHint = True
                IsChoosenFirstDirection = True
                Hinted = False
                If IsTerminal(StationIndex1) Then
                    ShowSkipTrackWHint = True
                    ChoosenStationIndex = StationIndex2 + 1
                    StationIndex = StationIndex2
                End If
                If IsTerminal(StationIndex2) Then
                    ShowSkipTrackWHint = True
                    ChoosenStationIndex = StationIndex1 + 1
                    StationIndex = StationIndex1
                End If
            End If
        End If

        ' While the prompt is open, the first select moves from the direction choice to station
        ' picking, and a second select teleports.
        If Game.IsControlJustPressed(2, GTA.Control.PhoneSelect) And ShowSkipWaitingHint = True Then
            ' Same fade and teleport as SkipTrack. Afterwards every board and prompt flag is
            ' reset, so the board is closed at the new location, and then the player pays 2.
            If ShowSkipTrackWHint = True Then
                Game.FadeScreenOut(500)
                Script.Wait(1000)
                Game.Player.Character.Position = New Vector3(0, 0, 300)
                Script.Wait(3000)
                Game.Player.Character.Position = NextStation(ChoosenStationIndex)
                Game.Player.Character.Heading = StationSpawnHeading(NextStation(ChoosenStationIndex))
                IsKnownNextStationIndex = False
                ShowDisplay = False
                DisplayMD = False
                ShowSkipTrackWHint = False
                ShowSkipWaitingHint = False
                IsChoosenFirstDirection = True
                IsInMetro = False
                TimerSet = 0
                Script.Wait(5000)
                Game.FadeScreenIn(500)
                Game.Player.Money = Game.Player.Money - 2
            Else
                ' Turns the chosen direction into a platform. When StationIndex1 is below 10,
                ' direction 1 uses StationIndex2 and direction 2 uses StationIndex1; otherwise the
                ' two swap. At Burton (5 and 14), direction 1 starts at 15, Portola Drive, and can
                ' go up to 19; direction 2 starts at 6, Strawberry, and can go up to 9.
                ShowSkipTrackWHint = True
                If IsChoosenFirstDirection = True Then
                    If StationIndex1 < 10 Then
                        ChoosenStationIndex = StationIndex2 + 1
                        StationIndex = StationIndex2
                    Else
                        ChoosenStationIndex = StationIndex1 + 1
                        StationIndex = StationIndex1
                    End If
                Else
                    If StationIndex1 < 10 Then
                        ChoosenStationIndex = StationIndex1 + 1
                        StationIndex = StationIndex1
                    Else
                        ChoosenStationIndex = StationIndex2 + 1
                        StationIndex = StationIndex2
                    End If
                End If
                Hinted = False
                Script.Wait(350)
            End If
        End If
        ' Before station picking, right selects direction 2. During picking, right steps forward
        ' until the terminal.
        If Game.IsControlJustPressed(2, GTA.Control.SniperZoom) Or Game.IsControlJustPressed(2, GTA.Control.PhoneRight) Then
            If ShowSkipTrackWHint = True Then
                If Not IsTerminal(ChoosenStationIndex) Then
                    ChoosenStationIndex = ChoosenStationIndex + 1
                End If
                Hinted = False
            Else
                IsChoosenFirstDirection = False
                Hinted = False
            End If
        End If
        ' Before station picking, left selects direction 1. During picking, left steps back no
        ' further than the station after StationIndex, so the player can't pick the platform they
        ' stand on.
        If Game.IsControlJustPressed(2, GTA.Control.SelectWeapon) Or Game.IsControlJustPressed(2, GTA.Control.PhoneLeft) Then
            If ShowSkipTrackWHint = True Then
                If Not ChoosenStationIndex = StationIndex + 1 Then
                    ChoosenStationIndex = ChoosenStationIndex - 1
                End If
                Hinted = False
            Else
                IsChoosenFirstDirection = True
                Hinted = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Remembers the player's last vehicle only when it is a bicycle. Other vehicle classes leave
    ''' LastBike unchanged, so the last bike is kept through trips in other vehicles.
    ''' </summary>
    Public Sub SaveBike()
        If Entity.Exists(Game.Player.Character.LastVehicle) Then
            If Game.Player.Character.LastVehicle.ClassType = VehicleClass.Cycles Then
                LastBike = Game.Player.Character.LastVehicle
            End If
        End If
    End Sub
    ''' <summary>
    ''' Carries LastBike across a ride. On boarding, a bike within 13 units is parked away from the
    ''' player. After the player leaves the metro, it is placed beside them. Nothing moves once
    ''' LastBike no longer exists.
    ''' </summary>
    Public Sub AttachDettachBike()
        If BikeAttached = False And Entity.Exists(LastBike) = True Then
            If IsInMetro = True Then
                If LastBike.Position.DistanceTo(Game.Player.Character.Position) < 13 Then
                    ' Persistence keeps the game from removing the bike while it sits parked at
                    ' (0, 0, 30) during the ride, and is given up when it lands. BikeAttached stops
                    ' it from being moved again on each tick.
                    LastBike.IsPersistent = True
                    LastBike.Position = New Vector3(0, 0, 30)
                    BikeAttached = True
                End If
            End If
        End If
        If BikeAttached = True And Entity.Exists(LastBike) = True Then
            If IsInMetro = False Then
                ' Placement waits until Timer is a multiple of 40, so it happens up to 39 ticks
                ' after IsInMetro turns false. The bike goes two units along (−sin h, cos h) for
                ' player heading h. At heading 0 it lands at (X, Y + 2); at heading 90 it lands at
                ' about (X − 2, Y).
                If Timer Mod 40 = 0 Then
                    Dim x1 As Single = Convert.ToSingle(System.Math.Sin(Game.Player.Character.Heading * System.Math.PI / 180)) * 2
                    Dim y1 As Single = Convert.ToSingle(System.Math.Cos(Game.Player.Character.Heading * System.Math.PI / 180)) * 2
                    Dim posBike As Vector3 = New Vector3(Game.Player.Character.Position.X - x1, Game.Player.Character.Position.Y + y1, Game.Player.Character.Position.Z)
                    LastBike.Position = posBike
                    LastBike.Heading = Game.Player.Character.Heading
                    LastBike.IsPersistent = False
                    BikeAttached = False
                End If
            End If
        End If
        If Game.Player.Character.GetVehicleIsTryingToEnter = LastBike Then
            If Game.IsControlPressed(2, GTA.Control.MoveUp) Or Game.IsControlPressed(2, GTA.Control.MoveDown) Or Game.IsControlPressed(2, GTA.Control.MoveRight) Or Game.IsControlPressed(2, GTA.Control.MoveLeft) Or Game.IsControlPressed(2, GTA.Control.MoveUpOnly) Or Game.IsControlPressed(2, GTA.Control.MoveDownOnly) Or Game.IsControlPressed(2, GTA.Control.MoveRightOnly) Or Game.IsControlPressed(2, GTA.Control.MoveLeftOnly) Then
            End If
        End If
    End Sub
    ''' <summary>
    ''' Charges 2 once per known ride, on the first tick the player is more than NearDistance from
    ''' the platform just left. With next 5, the charge comes on moving 50 units from Portola Drive
    ''' (4). FarePayed clears only when the index is forgotten.
    ''' </summary>
    Public Sub MetroFare()
        If IsKnownNextStationIndex = True Then
            If FarePayed = False Then
                If IsNear(NextStation(CurrentStationIndex(NextStationIndex))) = False Then
                    Game.Player.Money = Game.Player.Money - 2
                    FarePayed = True
                End If
            End If
        Else
            If FarePayed = True Then
                FarePayed = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Posts text as a help message through three native calls that run in this order: set the text
    ''' format, add the string, then display it.
    ''' </summary>
    Public Sub DisplayHelpTextThisFrame(ByVal text As String)
        Native.Function.Call(Hash._SET_TEXT_COMPONENT_FORMAT, "STRING")
        Native.Function.Call(Hash._ADD_TEXT_COMPONENT_STRING, text)
        Native.Function.Call(Hash._DISPLAY_HELP_TEXT_FROM_STRING_LABEL, 0, 0, 10, -1)
    End Sub
    ''' <summary>
    ''' Station board shown on foot near a platform. It keeps the first two platforms within
    ''' DisplayRadius in StationIndex1 and StationIndex2. For each, it finds the run's terminal by
    ''' stepping upward to 9 or 19: DisplayN is 1 for a run ending at Davis (19) and 2 for one
    ''' ending at LSIA (9). The direction shows that terminal's name, or Terminal when the platform
    ''' is the terminal itself. At Burton, 5 gives 2 with LSIA Terminal 4, and 14 gives 1 with
    ''' Davis.
    ''' </summary>
    Public Sub MetroDisplay()
        Dim station1 As String = ""
        Dim direction1 As String = ""
        Dim direction2 As String = ""
        Dim DisplayN1 As Short = 0
        Dim DisplayN2 As Short = 0
        ShowDisplay = False

        For i As Integer = 0 To 19
            ' Only platforms in range while the player is out of every vehicle and train count; a
            ' third platform in range fills neither slot.
            If Game.Player.Character.Position.DistanceTo(NextStation(i)) < DisplayRadius And Not Game.Player.Character.IsInVehicle And Not Game.Player.Character.IsInTrain Then
                station1 = StationName(NextStation(i))
                Dim TerminalIndex As Integer = i
                While Not IsTerminal(TerminalIndex)
                    TerminalIndex = TerminalIndex + 1
                End While
                If DisplayN1 = 0 Then
                    If TerminalIndex = 19 Then
                        DisplayN1 = 1
                    Else
                        DisplayN1 = 2
                    End If
                    If Not TerminalIndex = i Then
                        direction1 = StationName(NextStation(TerminalIndex))
                    Else
                        direction1 = "Terminal"
                    End If
                    StationIndex1 = i
                Else
                    If DisplayN2 = 0 Then
                        If TerminalIndex = 19 Then
                            DisplayN2 = 1
                        Else
                            DisplayN2 = 2
                        End If
                        If Not TerminalIndex = i Then
                            direction2 = StationName(NextStation(TerminalIndex))
                        Else
                            direction2 = "Terminal"
                        End If
                        StationIndex2 = i
                    End If
                End If
                ShowDisplay = True
            End If
        Next
        If ShowDisplay = True Then
            Game.DisableControlThisFrame(2, GTA.Control.Phone)
            Game.DisableControlThisFrame(2, GTA.Control.Context)
            If IsPremuim = True Then
                SkipWaiting()
            End If
            Dim RectangleBackground1 As UIRectangle = New UIRectangle(New Point(DisplayX, DisplayY), New Size(400, 163), Color.FromArgb(150, 0, 0, 0))
            RectangleBackground1.Draw()
            UI.DrawTexture(".\scripts\EnhancedMetro\Images\LST_Logo.png", 0, 1, 100, New Point(DisplayX + 170, DisplayY + 4), New Size(59, 59))

            Dim Text1 As UIText = New UIText(station1, New Point(DisplayX + 200, DisplayY + 66), 1, Color.FromArgb(255, 255, 255, 255), 2, True)
            Text1.Draw()
            ' Indices 0, 1, 6, 7, 12, 13, 18 and 19 get the M layout with a next-stop column. All
            ' other indices get a numbered layout with Platform, Train and Direction headings. The
            ' same index set chooses the symbol drawn below.
            If StationIndex1 = 0 Or StationIndex1 = 1 Or StationIndex1 = 6 Or StationIndex1 = 7 Or StationIndex1 = 12 Or StationIndex1 = 13 Or StationIndex1 = 18 Or StationIndex1 = 19 Then
                Text1 = New UIText("Displayed Next Stop", New Point(DisplayX + 112, DisplayY + 116), 0.25, Color.FromArgb(255, 255, 255, 255), 2, False)
                Text1.Draw()
                Text1 = New UIText("Direction", New Point(DisplayX + 256, DisplayY + 116), 0.25, Color.FromArgb(255, 255, 255, 255), 2, False)
                Text1.Draw()
            Else
                Text1 = New UIText("Platform", New Point(DisplayX + 56, DisplayY + 110), 0.25, Color.FromArgb(255, 255, 255, 255), 2, True)
                Text1.Draw()
                Text1 = New UIText("Train", New Point(DisplayX + 112, DisplayY + 116), 0.25, Color.FromArgb(255, 255, 255, 255), 2, False)
                Text1.Draw()
                Text1 = New UIText("Direction", New Point(DisplayX + 256, DisplayY + 116), 0.25, Color.FromArgb(255, 255, 255, 255), 2, False)
                Text1.Draw()
            End If

            'Metro Display for a M Symbol
            If StationIndex1 = 0 Or StationIndex1 = 1 Or StationIndex1 = 6 Or StationIndex1 = 7 Or StationIndex1 = 12 Or StationIndex1 = 13 Or StationIndex1 = 18 Or StationIndex1 = 19 Then
                If StationIndex1 = 0 Or StationIndex1 = 19 Then

                Else

                End If
            Else ' Metro Display for a number
                If StationIndex1 = 8 Or StationIndex1 = 11 Then


                Else

                End If
            End If

            'First part of the Metro Display
            If DisplayN1 <> 0 Then
                ' The next stop is the name of the following index, except that 7 shows Airport,
                ' 13 shows Pillbox North and 19 shows empty text.
                If StationIndex1 = 0 Or StationIndex1 = 1 Or StationIndex1 = 6 Or StationIndex1 = 7 Or StationIndex1 = 12 Or StationIndex1 = 13 Or StationIndex1 = 18 Or StationIndex1 = 19 Then

                    Text1 = New UIText("M", New Point(DisplayX + 56, DisplayY + 114), 1, Color.FromArgb(255, 255, 42, 63), 0, True)
                    Text1.Draw()
                    If StationIndex1 = 7 Then
                        Text1 = New UIText("Airport", New Point(DisplayX + 112, DisplayY + 127), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                    ElseIf StationIndex1 = 13 Then
                        Text1 = New UIText("Pillbox North", New Point(DisplayX + 112, DisplayY + 127), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                    ElseIf StationIndex1 = 19 Then
                        Text1 = New UIText("", New Point(DisplayX + 112, DisplayY + 127), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                    Else
                        Text1 = New UIText(StationName(NextStation(StationIndex1 + 1)), New Point(DisplayX + 112, DisplayY + 127), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                    End If
                    Text1.Draw()
                Else
                    ' At 8 and 11 the number and bound label are swapped compared with other
                    ' stations. There, DisplayN1 = 1 shows 2 and Southbound, while elsewhere it
                    ' shows 1 and Northbound.
                    If StationIndex1 = 8 Or StationIndex1 = 11 Then
                        If DisplayN1 = 1 Then
                            Text1 = New UIText("2", New Point(DisplayX + 56, DisplayY + 114), 1, Color.FromArgb(255, 255, 42, 63), 0, True)
                        Else
                            Text1 = New UIText("1", New Point(DisplayX + 56, DisplayY + 114), 1, Color.FromArgb(255, 255, 42, 63), 0, True)
                        End If
                        Text1.Draw()
                        If DisplayN1 = 1 Then
                            Text1 = New UIText("Southbound", New Point(DisplayX + 112, DisplayY + 127), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                        Else
                            Text1 = New UIText("Northbound", New Point(DisplayX + 112, DisplayY + 127), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                        End If
                        Text1.Draw()
                    Else
                        ' DisplayN1 is a Short and is converted to its digit text for UIText.
                        Text1 = New UIText(DisplayN1, New Point(DisplayX + 56, DisplayY + 114), 1, Color.FromArgb(255, 255, 42, 63), 0, True)
                        Text1.Draw()
                        If DisplayN1 = 1 Then
                            Text1 = New UIText("Northbound", New Point(DisplayX + 112, DisplayY + 127), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                        Else
                            Text1 = New UIText("Southbound", New Point(DisplayX + 112, DisplayY + 127), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                        End If
                        Text1.Draw()
                    End If
                End If
                ' Terminal is drawn in red; any terminus name is drawn in white.
                If direction1 = "Terminal" Then
                    Text1 = New UIText(direction1, New Point(DisplayX + 256, DisplayY + 127), 0.5, Color.FromArgb(255, 255, 0, 0), 2, False)
                Else
                    Text1 = New UIText(direction1, New Point(DisplayX + 256, DisplayY + 127), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                End If
                Text1.Draw()
            End If


            'Second part of the Metro Display
            If DisplayN2 <> 0 Then
                ' The second platform gets its own 40-pixel strip below the 163-pixel main panel,
                ' with each row 40 pixels lower than the first platform's.
                Dim RectangleBackground2 As UIRectangle = New UIRectangle(New Point(DisplayX, DisplayY + 163), New Size(400, 40), Color.FromArgb(150, 0, 0, 0))
                RectangleBackground2.Draw()

                If StationIndex2 = 0 Or StationIndex2 = 1 Or StationIndex2 = 6 Or StationIndex2 = 7 Or StationIndex2 = 12 Or StationIndex2 = 13 Or StationIndex2 = 18 Or StationIndex2 = 19 Then

                    Text1 = New UIText("M", New Point(DisplayX + 56, DisplayY + 154), 1, Color.FromArgb(255, 255, 42, 63), 0, True)
                    Text1.Draw()
                    If StationIndex2 = 7 Then
                        Text1 = New UIText("Airport", New Point(DisplayX + 112, DisplayY + 167), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                    ElseIf StationIndex2 = 13 Then
                        Text1 = New UIText("Pillbox North", New Point(DisplayX + 112, DisplayY + 167), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                    ElseIf StationIndex2 = 19 Then
                        Text1 = New UIText("", New Point(DisplayX + 112, DisplayY + 167), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                    Else
                        Text1 = New UIText(StationName(NextStation(StationIndex2 + 1)), New Point(DisplayX + 112, DisplayY + 167), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                    End If
                    Text1.Draw()
                Else
                    If StationIndex2 = 8 Or StationIndex2 = 11 Then
                        If DisplayN2 = 1 Then
                            Text1 = New UIText("2", New Point(DisplayX + 56, DisplayY + 154), 1, Color.FromArgb(255, 255, 42, 63), 0, True)
                        Else
                            Text1 = New UIText("1", New Point(DisplayX + 56, DisplayY + 154), 1, Color.FromArgb(255, 255, 42, 63), 0, True)
                        End If
                        Text1.Draw()
                        If DisplayN2 = 1 Then
                            Text1 = New UIText("Southbound", New Point(DisplayX + 112, DisplayY + 167), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                        Else
                            Text1 = New UIText("Northbound", New Point(DisplayX + 112, DisplayY + 167), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                        End If
                        Text1.Draw()
                    Else
                        Text1 = New UIText(DisplayN2, New Point(DisplayX + 56, DisplayY + 154), 1, Color.FromArgb(255, 255, 42, 63), 0, True)
                        Text1.Draw()

                        If DisplayN2 = 1 Then
                            Text1 = New UIText("Northbound", New Point(DisplayX + 112, DisplayY + 167), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                        Else
                            Text1 = New UIText("Southbound", New Point(DisplayX + 112, DisplayY + 167), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                        End If
                        Text1.Draw()
                    End If
                End If
                If direction2 = "Terminal" Then
                    Text1 = New UIText(direction2, New Point(DisplayX + 256, DisplayY + 167), 0.5, Color.FromArgb(255, 255, 0, 0), 2, False)
                Else
                    Text1 = New UIText(direction2, New Point(DisplayX + 256, DisplayY + 167), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                End If
                Text1.Draw()
            End If
        Else
            ' With no platform in range, the board closes itself by clearing DisplayMD, so Update
            ' stops calling this until the player toggles it again. The skip prompt is reset as
            ' well.
            DisplayMD = False
            If Hinted = True Then
                Hinted = False
            End If
            If ShowSkipWaitingHint = True Then
                ShowSkipWaitingHint = False
                ShowSkipTrackWHint = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' In-train board, drawn on every tick while IsInMetro regardless of DisplayMD; it clears
    ''' DisplayMD, so the station board is closed after boarding. Until the index is known, it calls
    ''' GetNextStationIndex and shows a welcome. After that, it shows the run's terminal and up to
    ''' four upcoming stops stacked upward 20 pixels apart, ending at the terminal.
    ''' </summary>
    Public Sub MetroDisplayInMetro()
        If IsInMetro = True Then
            If DisplayMD = True Then
                DisplayMD = False
            End If
            Dim RectangleBackground1 As UIRectangle = New UIRectangle(New Point(DisplayX, DisplayY), New Size(400, 115), Color.FromArgb(150, 0, 0, 0))
            RectangleBackground1.Draw()
            Dim Text3 As UIText = New UIText("M", New Point(DisplayX + 56, DisplayY + 23), 1, Color.FromArgb(255, 255, 42, 63), 0, True)
            Text3.Draw()
            If IsKnownNextStationIndex = False Then
                GetNextStationIndex()
                Text3 = New UIText("Welcome to", New Point(DisplayX + 256, DisplayY + 35), 0.5, Color.FromArgb(255, 255, 255, 255), 2, True)
                Text3.Draw()
                Text3 = New UIText("Los Santos Transit By Metro", New Point(DisplayX + 256, DisplayY + 50), 0.72, Color.FromArgb(255, 255, 255, 255), 2, True)
                Text3.Draw()
            Else
                ' Steps upward to 9 or 19, the end of the current run.
                Dim NextStationTerminalIndex As Integer = NextStationIndex
                While Not IsTerminal(NextStationTerminalIndex)
                    NextStationTerminalIndex = NextStationTerminalIndex + 1
                End While
                Dim RectangleBackground2 As UIRectangle = New UIRectangle(New Point(DisplayX, DisplayY + 115), New Size(400, 55), Color.FromArgb(150, 0, 0, 0))
                RectangleBackground2.Draw()
                Text3 = New UIText(StationName(NextStation(NextStationTerminalIndex)), New Point(DisplayX + 256, DisplayY + 25), 0.72, Color.FromArgb(255, 255, 255, 255), 2, True)
                Text3.Draw()
                Text3 = New UIText("Next Stop", New Point(DisplayX + 56, DisplayY + 150), 0.25, Color.FromArgb(255, 255, 255, 255), 2, True)
                Text3.Draw()
                Dim StopsTerminal As Boolean = False
                Text3 = New UIText(StationName(NextStation(NextStationIndex)), New Point(DisplayX + 112, DisplayY + 140), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                Text3.Draw()
                If NextStationIndex = NextStationTerminalIndex Then
                    StopsTerminal = True
                End If
                ' With next 7 it draws Puerto Del Sol at 140, LSIA Parking at 120 and LSIA
                ' Terminal 4 at 100, then stops because 9 is the terminal. With next 2 it draws
                ' indices 2 to 5 without reaching the terminal. Stopping at the terminal keeps
                ' NextStationIndex + 3 at 19 or below.
                If StopsTerminal = False Then
                    Text3 = New UIText(StationName(NextStation(NextStationIndex + 1)), New Point(DisplayX + 112, DisplayY + 140 - 20), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                    Text3.Draw()
                    If NextStationIndex + 1 = NextStationTerminalIndex Then
                        StopsTerminal = True
                    End If
                End If
                If StopsTerminal = False Then
                    Text3 = New UIText(StationName(NextStation(NextStationIndex + 2)), New Point(DisplayX + 112, DisplayY + 140 - 40), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                    Text3.Draw()
                    If NextStationIndex + 2 = NextStationTerminalIndex Then
                        StopsTerminal = True
                    End If
                End If
                If StopsTerminal = False Then
                    Text3 = New UIText(StationName(NextStation(NextStationIndex + 3)), New Point(DisplayX + 112, DisplayY + 140 - 60), 0.5, Color.FromArgb(255, 255, 255, 255), 2, False)
                    Text3.Draw()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Per-tick driver whose order matters. SkipTrack reads the index before UpdateNextStationIndex
    ''' advances it. An index that UpdateIsInMetro resolves is advanced on the next tick. The bike
    ''' and fare steps see the IsInMetro value set earlier in the same tick.
    ''' </summary>
    Public Sub Update(sender As Object, e As EventArgs) Handles MyBase.Tick
        If SettingsLoaded = False Then
            LoadSettings()
        End If
        If SettingsLoaded = True Then
            SkipTrack()
            UpdateNextStationIndex()
            UpdateIsInMetro()
            UpdateIsKnownNextStationIndex()
            SaveBike()
            AttachDettachBike()
            MetroFare()
            If IsPremuim = True Then
                If DisplayMD = True Then
                    MetroDisplay()
                End If
                MetroDisplayInMetro()
            End If

            ' With the default key, this is the same Context control SkipTrack reads in the same
            ' tick to open its picker.
            If (EnableCustomDisplayKey = False And Game.IsControlJustPressed(2, GTA.Control.Context)) Or (EnableCustomDisplayKey = True And Game.IsKeyPressed(CustomDisplayKey)) Then
                ' The first branch clears CanToggleDisplay, so the second branch can't undo the same
                ' toggle in the same tick. IsKeyPressed reports a held key, and CanToggleDisplay comes
                ' back only every 4th tick, so holding the custom key toggles the board at most once
                ' per 4 ticks.
                If DisplayMD = False And CanToggleDisplay = True Then
                    DisplayMD = True
                    CanToggleDisplay = False
                End If
                If DisplayMD = True And CanToggleDisplay = True Then
                    DisplayMD = False
                    ShowSkipTrackWHint = False
                    ShowSkipWaitingHint = False
                    IsChoosenFirstDirection = True
                    CanToggleDisplay = False
                End If
            End If

            ' Timer drives the bike placement, the 5000-tick countdown and the toggle debounce.
            Timer = Timer + 1

            If Timer Mod 4 = 0 Then
                CanToggleDisplay = True
            End If

            ' Wraps only while no countdown runs, so Timer - TimerSet never spans a wrap. Wrapping
            ' to 1 rather than 0 means a later stamp never stores the 0 that means no countdown.
            If Timer > 36000 And TimerSet = 0 Then
                Timer = 1
            End If

        End If
    End Sub

    Public Sub Pressed(sender As Object, k As KeyEventArgs) Handles MyBase.KeyDown
        If k.KeyCode = Keys.NumPad7 Then

        End If
    End Sub
End Class
