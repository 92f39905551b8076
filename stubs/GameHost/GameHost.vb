' Stand-in for the game loading this script (GTA V with ScriptHookVDotNet 2). Run in a game folder: it loads
' scripts\*.dll, creates each GTA.Script class, ticks them every frame and turns typed commands into keys:
'   KEY (T, NumPad5, F)   press and release it     hold KEY / release KEY   keep it down / let it go
'   wait MS               run frames for MS ms     ped                      a ped 1 in front of the player
'   prop HASH             a prop of that model 2 in front of the player
' After each command it prints what the game would show.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math

Module GameHost

    Private Const frameMs As Integer = 16

    Sub Main()
        For Each file As String In IO.Directory.GetFiles("scripts", "*.dll")
            For Each t As Type In Reflection.Assembly.LoadFrom(file).GetTypes()
                If t.IsSubclassOf(GetType(Script)) AndAlso Not t.IsAbstract Then
                    Activator.CreateInstance(t)
                    Console.WriteLine("loaded " & t.Name & " from " & file)
                End If
            Next
        Next

        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            Dim words As String() = line.Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length > 0 Then
                Try
                    run(words)
                Catch ex As Exception
                    Console.WriteLine("? " & ex.Message)
                End Try
                report()
            End If
            line = Console.ReadLine()
        Loop
    End Sub

    Private Function parseKey(name As String) As Keys
        Return DirectCast([Enum].Parse(GetType(Keys), name, True), Keys)
    End Function

    Private Sub frames(ms As Integer)
        Dim endTime As Date = Now.AddMilliseconds(ms)
        Do
            GameState.Frame()
            Threading.Thread.Sleep(frameMs)
        Loop While Now < endTime
    End Sub

    Private Function inFront(distance As Single) As Vector3
        Dim player As Ped = Game.Player.Character
        Return player.GetOffsetInWorldCoords(New Vector3(0, distance, 0))
    End Function

    Private Sub run(words As String())
        Select Case words(0).ToLower()
            Case "wait"
                frames(Integer.Parse(words(1)))
            Case "hold", "release"
                GameState.SetKey(parseKey(words(1)), words(0).ToLower() = "hold")
                frames(frameMs)
            Case "ped"
                Dim ped As New Ped()
                ped.Position = inFront(1)
                Console.WriteLine("ped " & ped.Handle & " at " & ped.Position.ToString())
            Case "prop"
                Dim prop As New Prop()
                prop.Model = New Model(Integer.Parse(words(1)))
                prop.Position = inFront(2)
                Console.WriteLine("prop " & prop.Handle & " at " & prop.Position.ToString())
            Case Else
                Dim key As Keys = parseKey(words(0))
                GameState.SetKey(key, True)
                frames(frameMs)
                GameState.SetKey(key, False)
                frames(frameMs)
        End Select
    End Sub

    Private shownNotices, shownSubtitles, shownSounds, shownPlayed, shownExplosions As Integer

    Private Sub printNew(label As String, items As List(Of String), ByRef shown As Integer)
        For i As Integer = shown To items.Count - 1
            Console.WriteLine(label & items(i))
        Next
        shown = items.Count
    End Sub

    Private Sub report()
        Dim player As Ped = Game.Player.Character
        Console.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "timescale {0:0.00} | player {1} velocity {2} health {3}",
                                        Game.TimeScale, player.Position, player.Velocity, player.Health))
        For Each ent As Entity In GameState.Entities
            If ent IsNot player Then Console.WriteLine("  " & ent.GetType().Name & " " & ent.Handle & " at " & ent.Position.ToString() & " health " & ent.Health)
        Next
        For i As Integer = shownExplosions To GameState.Explosions.Count - 1
            Console.WriteLine("explosion: " & GameState.Explosions(i).Type.ToString() & " at " & GameState.Explosions(i).Position.ToString())
        Next
        shownExplosions = GameState.Explosions.Count
        printNew("notice: ", GameState.Notifications, shownNotices)
        printNew("subtitle: ", GameState.Subtitles, shownSubtitles)
        If GameState.DrawnText.Count > 0 Then Console.WriteLine("drawn: " & String.Join(" | ", GameState.DrawnText))
        printNew("game sound: ", GameState.Sounds, shownSounds)
        SyncLock WMPlayerStandIn.Played
            printNew("sound file: ", WMPlayerStandIn.Played, shownPlayed)
        End SyncLock
    End Sub

End Module
