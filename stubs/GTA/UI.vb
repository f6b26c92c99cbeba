' Stand-in for the game's scripting API: drawing on the screen, and the frame that the host
' feeds with input and reads the screen from (the host's side, which the game keeps inside).
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Namespace GTA
    Public Class UIRectangle
        Private ReadOnly position As Point, size As Size, color As Color

        Public Sub New(position As Point, size As Size, color As Color)
            Me.position = position
            Me.size = size
            Me.color = color
        End Sub

        Public Sub Draw()
            Frame.Screen.Add($"rectangle at {position.X},{position.Y} size {size.Width},{size.Height} color {Frame.Argb(color)}")
        End Sub
    End Class

    Public Class UIText
        Private ReadOnly caption As String, position As Point, scale As Single, color As Color, font As Integer, centered As Boolean

        Public Sub New(caption As String, position As Point, scale As Single, color As Color, font As Integer, centered As Boolean)
            Me.caption = caption
            Me.position = position
            Me.scale = scale
            Me.color = color
            Me.font = font
            Me.centered = centered
        End Sub

        Public Sub Draw()
            Frame.Screen.Add(FormattableString.Invariant($"text ""{caption}"" at {position.X},{position.Y} scale {scale} color {Frame.Argb(color)} font {font}") & If(centered, " centred", ""))
        End Sub
    End Class

    Public NotInheritable Class UI
        ''' <summary>The game cannot draw a file that is not there.</summary>
        Public Shared Sub DrawTexture(filename As String, index As Integer, level As Integer, time As Integer, pos As Point, size As Size)
            If Not File.Exists(filename) Then Throw New FileNotFoundException("No texture file", filename)
            Frame.Screen.Add($"texture {filename} at {pos.X},{pos.Y} size {size.Width},{size.Height}")
        End Sub
    End Class

    ''' <summary>The host's side of the game: the player's input and what this frame shows.</summary>
    Public NotInheritable Class Frame
        ''' <summary>Controls pressed for the next tick; the host clears them after it.</summary>
        Public Shared ReadOnly Pressed As New HashSet(Of Control)
        Public Shared ReadOnly KeysDown As New HashSet(Of Keys)
        ''' <summary>This frame's screen, one item a line; the host clears it before each tick.</summary>
        Public Shared ReadOnly Screen As New List(Of String)
        Public Shared Clock As Integer
        ''' <summary>A help text, a fade or a wait, when it happens.</summary>
        Public Shared Event Happened(text As String)

        Friend Shared Sub Tell(text As String)
            RaiseEvent Happened(text)
        End Sub

        Friend Shared Function Argb(color As Color) As String
            Return $"{color.A},{color.R},{color.G},{color.B}"
        End Function
    End Class
End Namespace
