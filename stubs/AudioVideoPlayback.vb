' Stand-in for Managed DirectX 9's AudioVideoPlayback, a sound device that can't be had here.
' It opens the file as the real one does and keeps the player's state; no sound is played.
Imports System.IO

Namespace Microsoft.DirectX.AudioVideoPlayback

    Public Class Audio
        Public Event Ending As EventHandler
        Public Event Pausing As EventHandler
        Public Event Starting As EventHandler
        Public Event Stopping As EventHandler
        Public Event Disposing As EventHandler

        Public CurrentPosition As Double
        Public Volume As Integer
        Private State As Boolean

        Public Shared Function FromFile(ByVal fileName As String, ByVal autoRun As Boolean) As Audio
            Dim Player As New Audio
            Player.Open(fileName, autoRun)
            Return Player
        End Function

        ''' <summary>Fails on a missing file; with autoRun the track starts at once.</summary>
        Public Sub Open(ByVal fileName As String, ByVal autoRun As Boolean)
            If Not File.Exists(fileName) Then Throw New FileNotFoundException("Cannot open the media file.", fileName)
            CurrentPosition = 0
            State = autoRun
        End Sub

        Public Sub Play()
            State = True
        End Sub

        Public Sub [Stop]()
            State = False
            CurrentPosition = 0
        End Sub

        Public ReadOnly Property Playing As Boolean
            Get
                Return State
            End Get
        End Property

        Public ReadOnly Property Stopped As Boolean
            Get
                Return Not State
            End Get
        End Property
    End Class

End Namespace
