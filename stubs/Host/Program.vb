' The example host: it does the game's part for the scripts in scripts\ under the working folder.
' It creates each Script class there, then reads commands from standard input, one a line, and
' after each tick prints that frame's screen and the player.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math

''' <summary>
''' Drives the scripts from standard input in place of a running game: Start creates every Script
''' subclass found in scripts\*.dll, and each command line moves the player, queues input or runs
''' ticks, after which the frame's screen and the player are printed.
''' </summary>
Public Module Program
    Private ReadOnly Scripts As New List(Of Script)

    Sub Main()
        AddHandler Frame.Happened, AddressOf Console.WriteLine
        Start()
        Dim line = Console.ReadLine()
        While line IsNot Nothing
            Run(line)
            line = Console.ReadLine()
        End While
    End Sub

    ''' <summary>A new player with 100 in money, no input, and each script created afresh.</summary>
    Public Sub Start()
        Game.Player = New Player With {.Money = 100}
        Frame.Pressed.Clear()
        Frame.KeysDown.Clear()
        Frame.Screen.Clear()
        Scripts.Clear()
        For Each file In Directory.GetFiles("scripts", "*.dll")
            For Each type In Assembly.LoadFrom(file).GetTypes()
                If type.IsSubclassOf(GetType(Script)) Then Scripts.Add(CType(Activator.CreateInstance(type), Script))
            Next
        Next
    End Sub

    Public Sub Run(line As String)
        Dim words = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return
        Dim player = Game.Player.Character
        Select Case words(0)
            Case "at"
                Dim position = PositionIn(words)
                If player.IsInTrain Then player.CurrentVehicle.Position = position Else player.Position = position
                player.Heading = If(words.Length > 4, CSng(Val(words(4))), 0)
            Case "train"
                If words(1) = "on" Then
                    player.CurrentVehicle = New Vehicle With {.ClassType = VehicleClass.Trains, .Position = player.Position}
                Else
                    player.Position = player.Position ' which takes them off the train
                End If
            Case "bike"
                player.LastVehicle = New Vehicle With {.ClassType = VehicleClass.Cycles, .Position = PositionIn(words)}
            Case "press"
                Frame.Pressed.Add(CType([Enum].Parse(GetType(GTA.Control), words(1)), GTA.Control))
            Case "key"
                Dim key = CType([Enum].Parse(GetType(Keys), words(1)), Keys)
                Frame.KeysDown.Add(key)
                For Each script In Scripts
                    script.RaiseKeyDown(key)
                Next
            Case "up"
                Frame.KeysDown.Remove(CType([Enum].Parse(GetType(Keys), words(1)), Keys))
            Case "tick"
                ' Frames pass only when a tick command asks for them, unlike the game, which
                ' raises Tick every frame by itself.
                For frames = 1 To If(words.Length > 1, CInt(words(1)), 1)
                    Tick()
                Next
                For Each item In Frame.Screen
                    Console.WriteLine(item)
                Next
                Console.WriteLine("player at {0} heading {1} money {2}, {3}the train, bicycle {4}", Text(player.Position), Text(player.Heading), Game.Player.Money,
                                  If(player.IsInTrain, "on ", "off "), If(player.LastVehicle Is Nothing, "none", "at " & Text(player.LastVehicle.Position)))
            Case Else
                Console.WriteLine("unknown command: " & line)
        End Select
    End Sub

    ''' <summary>One frame: each script's Tick runs, and one that throws is stopped.</summary>
    Private Sub Tick()
        Frame.Screen.Clear()
        For Each script In Scripts.ToArray()
            Try
                script.RaiseTick()
            Catch failure As Exception
                Scripts.Remove(script)
                Console.WriteLine("{0} stopped: {1}: {2}", script.GetType().Name, failure.GetType().Name, failure.Message)
            End Try
        Next
        Frame.Pressed.Clear()
    End Sub

    Private Function PositionIn(words As String()) As Vector3
        Return New Vector3(CSng(Val(words(1))), CSng(Val(words(2))), CSng(Val(words(3))))
    End Function

    Private Function Text(value As Single) As String
        Return value.ToString("0.##", CultureInfo.InvariantCulture)
    End Function

    Private Function Text(position As Vector3) As String
        Return Text(position.X) & " " & Text(position.Y) & " " & Text(position.Z)
    End Function
End Module
