' Stand-in for the game's scripting API: the script base class and its settings.
Imports System.IO
Imports System.Windows.Forms

Namespace GTA
    Public Class Script
        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler

        ''' <summary>Read from the .ini that is named after the script's dll and lies beside it.</summary>
        Public ReadOnly Property Settings As ScriptSettings

        Public Sub New()
            Settings = ScriptSettings.Load(Path.ChangeExtension([GetType]().Assembly.Location, ".ini"))
        End Sub

        ''' <summary>Pauses the script: the game's clock moves on while nothing of it runs.</summary>
        Public Shared Sub Wait(ms As Integer)
            Frame.Clock += ms
            Frame.Tell("wait " & ms & " ms, clock at " & Frame.Clock & " ms")
        End Sub

        ''' <summary>Called by the host once a frame.</summary>
        Public Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Called by the host when a keyboard key goes down.</summary>
        Public Sub RaiseKeyDown(key As Keys)
            RaiseEvent KeyDown(Me, New KeyEventArgs(key))
        End Sub
    End Class

    Public Class ScriptSettings
        Private ReadOnly values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Reads "[SECTION]" and "KEY=VALUE" lines; a missing file gives no values.</summary>
        Public Shared Function Load(file As String) As ScriptSettings
            Dim settings As New ScriptSettings()
            If Not IO.File.Exists(file) Then Return settings
            Dim section = ""
            For Each raw In IO.File.ReadAllLines(file)
                Dim line = raw.Trim()
                Dim equals = line.IndexOf("="c)
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2).Trim()
                ElseIf equals > 0 AndAlso Not line.StartsWith(";") Then
                    settings.values(section & "]" & line.Substring(0, equals).Trim()) = line.Substring(equals + 1).Trim()
                End If
            Next
            Return settings
        End Function

        ''' <summary>The value in the file, or an empty string where the key is not there.</summary>
        Public Function GetValue(section As String, name As String) As String
            Dim value As String = Nothing
            If values.TryGetValue(section & "]" & name, value) Then Return value
            Return ""
        End Function
    End Class
End Namespace
