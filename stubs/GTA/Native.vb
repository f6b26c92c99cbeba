' Stand-in for the game's scripting API: GTA.Native, with only the hashes that src/ calls.
Namespace GTA.Native
    Public Enum Hash
        _SET_TEXT_COMPONENT_FORMAT
        _ADD_TEXT_COMPONENT_STRING
        _DISPLAY_HELP_TEXT_FROM_STRING_LABEL
    End Enum

    Public NotInheritable Class [Function]
        Private Shared text As String = ""

        ''' <summary>
        ''' The format call starts a text, each component call adds a string to it, and the display
        ''' call shows it as the help text.
        ''' </summary>
        Public Shared Sub [Call](hash As Hash, ParamArray arguments As Object())
            Select Case hash
                Case Hash._SET_TEXT_COMPONENT_FORMAT
                    text = ""
                Case Hash._ADD_TEXT_COMPONENT_STRING
                    text &= CStr(arguments(0))
                Case Hash._DISPLAY_HELP_TEXT_FROM_STRING_LABEL
                    Frame.Tell("help: " & text)
            End Select
        End Sub
    End Class
End Namespace
