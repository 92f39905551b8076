' Stand-in for Windows Media Player's COM object "WMPlayer.OCX", which there is no COM to give here: Mono's
' CreateObject makes this class by its ProgId. It plays nothing; it reports what it would play.
Imports System.Runtime.InteropServices

<ProgId("WMPlayer.OCX")>
Public Class WMPlayerStandIn
    ''' <summary>"file volume=N" for each play, oldest first.</summary>
    Public Shared Played As New List(Of String)

    Public URL As String = ""
    Public settings As New PlayerSettings()
    Public controls As New PlayerControls(Me)

    Public Class PlayerSettings
        Public volume As Integer = 100
        Public Modes As New Dictionary(Of String, Boolean)
        Public Sub setMode(mode As String, value As Boolean)
            Modes(mode) = value
        End Sub
    End Class

    Public Class PlayerControls
        Private ReadOnly owner As WMPlayerStandIn
        Public Playing As Boolean
        Public Sub New(owner As WMPlayerStandIn)
            Me.owner = owner
        End Sub
        Public Sub play()
            Playing = True
            SyncLock Played
                Played.Add(owner.URL & " volume=" & owner.settings.volume)
            End SyncLock
        End Sub
        Public Sub [stop]()
            Playing = False
        End Sub
    End Class
End Class
