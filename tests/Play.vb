Imports System.Windows.Forms
Imports GTA
Imports GTA.Native

''' <summary>
''' Drives the script as the game does: a fresh world and scripts folder, frames, key presses.
''' </summary>
Public Module Play

    ''' <summary>
    ''' Creates the script in an empty scripts folder (but for the given ini text) and runs its first tick;
    ''' with bCloseWarning the beta warning is closed with F.
    ''' </summary>
    Public Function startScript(Optional ByVal bCloseWarning As Boolean = True, Optional ByVal ini As String = "") As QuantumBreak
        resetGame(ini)
        Dim script As New QuantumBreak()
        waitMs(250)
        If bCloseWarning Then press(Keys.F)
        Return script
    End Function

    ''' <summary>
    ''' In the game folder, an empty world and scripts folder, but for the script's settings when ini is given.
    ''' </summary>
    Public Sub resetGame(ByVal ini As String)
        ' The runner starts in the tests' folder; the game folder laid out for them is named by GAME_DIR.
        Environment.CurrentDirectory = Environment.GetEnvironmentVariable("GAME_DIR")
        GameState.Reset()
        WMPlayerStandIn.Played.Clear()
        THelper.meleeAttacks.Clear()
        For Each file As String In IO.Directory.GetFiles("scripts")
            IO.File.Delete(file)
        Next
        If ini <> "" Then IO.File.WriteAllText("scripts/QuantumBreak.ini", ini)
    End Sub

    Public Sub frames(ByVal count As Integer)
        For i As Integer = 1 To count
            GameState.Frame()
        Next
    End Sub

    ''' <summary>
    ''' Runs frames for the given real time, as the script's timers use the clock.
    ''' </summary>
    Public Sub waitMs(ByVal ms As Integer)
        Dim endTime As Date = Now.AddMilliseconds(ms)
        Do
            GameState.Frame()
            Threading.Thread.Sleep(10)
        Loop While Now < endTime
    End Sub

    Public Sub press(ByVal key As Keys)
        GameState.SetKey(key, True)
        frames(1)
        GameState.SetKey(key, False)
        frames(1)
    End Sub

    Public Sub hold(ByVal key As Keys, ByVal bDown As Boolean)
        GameState.SetKey(key, bDown)
        frames(1)
    End Sub

    Public Function ini(ByVal file As String) As String
        Return IO.File.ReadAllText("scripts/" & file)
    End Function

    Public Function calls(ByVal hash As Hash) As List(Of Object())
        Return GameState.Calls.Where(Function(c) c.Key = hash).Select(Function(c) c.Value).ToList()
    End Function

End Module
