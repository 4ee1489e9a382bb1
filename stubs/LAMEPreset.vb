' Stand-in for NAudio.Lame's LAMEPreset (not served by any registry): only the presets the
' callers name.
Namespace NAudio.Lame
    Public Enum LAMEPreset
        V9
    End Enum
End Namespace
