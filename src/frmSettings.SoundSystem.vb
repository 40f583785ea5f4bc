Partial Public Class frmSettings
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' Values run 0 to 5 in declaration order, so reordering members renumbers them.
    ''' </summary>
    Public Enum SoundSystem
        ''' <summary>
        ''' Being 0, this is what an unset SoundSystem holds.
        ''' </summary>
        SOUNDSYSTEM_NONE

        ''' <summary>Default Windows sound system</summary>
        SOUNDSYSTEM_WINMM
        SOUNDSYSTEM_DSOUND

        ''' <summary>Advanced Linux Sound Architecture</summary>
        SOUNDSYSTEM_ALSA

        ''' <summary>Core Audio for Apple systems</summary>
        SOUNDSYSTEM_COREAUDIO

        ''' <summary>Windows Audio Services</summary>
        SOUNDSYSTEM_WASAPI
    End Enum

End Class
