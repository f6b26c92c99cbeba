' Stand-in for the game's scripting API: the game, the player and the entities of its world.
Imports System.Windows.Forms
Imports GTA.Math

Namespace GTA
    Public Enum Control
        Context
        Phone
        PhoneLeft
        PhoneRight
        PhoneSelect
        SniperZoom
        SelectWeapon
        MoveUp
        MoveDown
        MoveRight
        MoveLeft
        MoveUpOnly
        MoveDownOnly
        MoveRightOnly
        MoveLeftOnly
    End Enum

    Public Enum VehicleClass
        Cycles
        Trains
    End Enum

    Public NotInheritable Class Game
        ''' <summary>Set anew by the host when it starts.</summary>
        Public Shared Property Player As New Player()

        ''' <summary>A control reads as pressed on the tick after the player pressed it.</summary>
        Public Shared Function IsControlJustPressed(inputMode As Integer, control As Control) As Boolean
            Return Frame.Pressed.Contains(control)
        End Function

        Public Shared Function IsControlPressed(inputMode As Integer, control As Control) As Boolean
            Return Frame.Pressed.Contains(control)
        End Function

        ''' <summary>
        ''' Turns off the game's own use of the control for this frame; this stand-in has no such
        ''' use, and the script still reads the press.
        ''' </summary>
        Public Shared Sub DisableControlThisFrame(inputMode As Integer, control As Control)
        End Sub

        Public Shared Function IsKeyPressed(key As Keys) As Boolean
            Return Frame.KeysDown.Contains(key)
        End Function

        Public Shared Sub FadeScreenOut(time As Integer)
            Frame.Tell("fade out " & time & " ms")
        End Sub

        Public Shared Sub FadeScreenIn(time As Integer)
            Frame.Tell("fade in " & time & " ms")
        End Sub
    End Class

    Public Class Player
        Public ReadOnly Property Character As New Ped()
        Public Property Money As Integer
    End Class

    Public Class Entity
        Public Overridable Property Position As Vector3
        Public Property Heading As Single
        Public Property IsPersistent As Boolean

        Public Shared Function Exists(entity As Entity) As Boolean
            Return entity IsNot Nothing
        End Function

        Public Shared Operator =(left As Entity, right As Entity) As Boolean
            Return left Is right
        End Operator

        Public Shared Operator <>(left As Entity, right As Entity) As Boolean
            Return left IsNot right
        End Operator
    End Class

    Public Class Vehicle
        Inherits Entity
        Public Property Speed As Single
        Public Property ClassType As VehicleClass
    End Class

    Public Class Ped
        Inherits Entity

        ''' <summary>The vehicle the ped sits in, set by the host; the ped is where it is.</summary>
        Public Property CurrentVehicle As Vehicle
        Public Property LastVehicle As Vehicle

        ''' <summary>Setting the position takes the ped off what it sits in, as the game does.</summary>
        Public Overrides Property Position As Vector3
            Get
                If CurrentVehicle Is Nothing Then Return MyBase.Position
                Return CurrentVehicle.Position
            End Get
            Set(value As Vector3)
                CurrentVehicle = Nothing
                MyBase.Position = value
            End Set
        End Property

        Public ReadOnly Property IsInVehicle As Boolean
            Get
                Return CurrentVehicle IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsInTrain As Boolean
            Get
                Return IsInVehicle AndAlso CurrentVehicle.ClassType = VehicleClass.Trains
            End Get
        End Property

        ''' <summary>The host gives the player no way to try to enter a vehicle.</summary>
        Public Function GetVehicleIsTryingToEnter() As Vehicle
            Return Nothing
        End Function
    End Class
End Namespace
