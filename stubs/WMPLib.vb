' Stand-in for WMPLib, the COM interop of Windows Media Player, which does not exist here: the
' player plays nothing and reports the file it is asked to play.
Namespace WMPLib
    Public Interface IWMPControls
        Sub play()
    End Interface

    Public Interface WindowsMediaPlayer
        Property URL As String
        ReadOnly Property controls As IWMPControls
    End Interface

    Public Class WindowsMediaPlayerClass
        Implements WindowsMediaPlayer, IWMPControls

        ''' <summary>The file of the last play() of any player.</summary>
        Public Shared LastPlayed As String
        Public Property URL As String Implements WindowsMediaPlayer.URL

        Public ReadOnly Property controls As IWMPControls Implements WindowsMediaPlayer.controls
            Get
                Return Me
            End Get
        End Property

        Public Sub play() Implements IWMPControls.play
            LastPlayed = URL
            Console.WriteLine("WMPLib stand-in: play " & URL)
        End Sub
    End Class
End Namespace
