Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>
''' The public classes other callers use: the activation check, TMenu and the settings file.
''' </summary>
Public Class LibraryTests

    ''' <summary>
    ''' The refused check must leave bloaded False, and message() must put one refusal text in both
    ''' the latest notification and the latest subtitle.
    ''' </summary>
    <Fact>
    Public Sub Activation_RefusesAndShowsTheNotice()
        resetGame("")

        Dim check As New moddingMethods("Quantum Break")
        Assert.False(check.bloaded)
        ' Mono has no WMI, so the processor query fails and the check reports and logs the error.
        Assert.Contains("Error activating: ", IO.File.ReadAllText("scripts/QuantumBreak.log"))

        check.message("Quantum Break")
        Assert.Equal("Quantum Break mod is not activated, use link from readme.txt to do it...", GameState.Notifications.Last())
        Assert.Equal(GameState.Notifications.Last(), GameState.Subtitles.Last())
    End Sub

    ''' <summary>
    ''' Each menu starts from a fresh game through resetGame; items are named item0, item1 and so
    ''' on, with captions Item 0, Item 1 and so on.
    ''' </summary>
    Private Shared Function menuOf(ByVal count As Integer) As TMenu
        resetGame("")
        Dim menu As New TMenu("Test")
        For i As Integer = 0 To count - 1
            menu.addItem("item" & i, "Item " & i)
        Next
        menu.showMenu()
        ' Keys are ignored for 200 ms after the menu is made, as after a typed input.
        Threading.Thread.Sleep(210)
        Return menu
    End Function

    ''' <summary>
    ''' DrawnText is cleared first because menuTick runs here outside GameState.Frame, which would
    ''' otherwise clear it; only item captions are kept from what was drawn.
    ''' </summary>
    Private Shared Function drawnItems(ByVal menu As TMenu) As List(Of String)
        GameState.DrawnText.Clear()
        menu.menuTick()
        Return GameState.DrawnText.Where(Function(t) t.StartsWith("Item ")).ToList()
    End Function

    ''' <summary>
    ''' A repeated name gives Nothing and leaves latestItemCreated Nothing, while empty names may
    ''' repeat; index 0 puts the new item first, and its caption joins "Top" and "1".
    ''' </summary>
    <Fact>
    Public Sub Menu_AddItemRefusesDuplicatesAndInsertsAtIndex()
        Dim menu As TMenu = menuOf(3)
        Assert.Null(menu.addItem("item1", "Again"))
        Assert.Null(menu.latestItemCreated)
        Assert.NotNull(menu.addItem("", "Unnamed"))
        Assert.NotNull(menu.addItem("", "Unnamed too"))

        Dim first As TMenu.TMenuItem = menu.addItem("top", "Top", "1", 0)

        Assert.Same(first, menu.itens(0))
        Assert.Same(first, menu.findItem("top"))
        Assert.Equal("Top1", first.getCaption())
        ' The count of 6 is three items from menuOf, two unnamed ones and "top"; the refused
        ' duplicate adds none.
        Assert.Equal(6, menu.itens.Count)
    End Sub

    <Fact>
    Public Sub Menu_UpWrapsToTheLastPageAndDownScrollsThenRestarts()
        Dim menu As TMenu = menuOf(30)
        Assert.Equal(25, drawnItems(menu).Count)

        ' Thirty items show 25 rows at a time, so Up from index 0 wraps to 29 and shows the last
        ' page, items 5 to 29 (30 − 25 = 5), which leaves Item 4 off screen.
        Assert.Equal(TMenu.menuResult.navigate, menu.keyDown(Keys.NumPad8))
        Assert.Equal(29, menu.index)
        Dim shown As List(Of String) = drawnItems(menu)
        Assert.DoesNotContain("Item 4", shown)
        Assert.Contains("Item 5", shown)

        ' Down from the last item wraps to index 0 and back to the first page of 25.
        menu.index = 29
        menu.keyDown(Keys.NumPad2)
        Assert.Equal(0, menu.index)
        Assert.Equal(25, drawnItems(menu).Count)

        ' Down past the bottom row scrolls the window one row and keeps the next item selected.
        For i As Integer = 1 To 25
            menu.keyDown(Keys.NumPad2)
        Next
        ' Twenty-five presses from 0 reach index 25, one row below the window, so the window
        ' starts at Item 1.
        Assert.Equal({"Item 25", "Item 1"}, {menu.selectedItem().caption, drawnItems(menu).First()})

        ' With looping off, PageUp on the first item stays there instead of wrapping.
        menu.bLoopList = False
        menu.index = 0
        menu.keyDown(Keys.PageUp)
        Assert.Equal("item0", menu.selectedItem().name)
        Assert.Equal(0, menu.index)
    End Sub

    ''' <summary>
    ''' Enter on an ordinary item selects it without closing the menu; selecting the item added as
    ''' "close" closes it, after which keys give none.
    ''' </summary>
    <Fact>
    Public Sub Menu_SelectingCloseClosesAndNumPad0Closes()
        Dim menu As TMenu = menuOf(2)
        menu.addItem("close", "Close")
        Assert.Equal(TMenu.menuResult.selectItem, menu.keyDown(Keys.Enter))
        Assert.True(menu.bMenuOn)

        menu.index = 2
        Assert.Equal(TMenu.menuResult.selectItem, menu.keyDown(Keys.NumPad5))
        Assert.False(menu.bMenuOn)
        Assert.Equal(TMenu.menuResult.none, menu.keyDown(Keys.NumPad2))

        menu.showMenu()
        menu.keyDown(Keys.NumPad0)
        Assert.False(menu.bMenuOn)

        Assert.Equal(TMenu.menuResult.none, menuOf(0).keyDown(Keys.Enter))
    End Sub

    ''' <summary>
    ''' Typed letters build a search text: S matches Speed (index 1) by prefix, and SPA narrows the
    ''' match to Spawn (index 2).
    ''' </summary>
    <Fact>
    Public Sub Menu_SearchOnKeypressPrefersPrefixOverSubstring()
        Dim menu As TMenu = menuOf(0)
        menu.addItem("a", "Weapons")
        menu.addItem("b", "Speed")
        menu.addItem("c", "Spawn")
        menu.bSearchOnKeypress = True

        menu.keyDown(Keys.S)
        Assert.Equal(1, menu.index)
        menu.keyDown(Keys.P)
        menu.keyDown(Keys.A)
        Assert.Equal(2, menu.index)

        For i As Integer = 1 To 3
            menu.keyDown(Keys.Back)
        Next
        ' After three Backspaces remove the three typed letters, no caption starts with E, so the
        ' substring match in Weapons, the first such item, wins over Speed.
        menu.keyDown(Keys.E)
        Assert.Equal(0, menu.index)
        ' NumPad5 only selects; it does not type an "e" that would find "Speed".
        menu.keyDown(Keys.NumPad5)
        Assert.Equal(0, menu.index)

        ' A match below the window scrolls it into view.
        menu = menuOf(30)
        menu.bSearchOnKeypress = True
        ' Typing 2 then 8 finds Item 28, which lies beyond the first 25 rows.
        menu.keyDown(Keys.D2)
        menu.keyDown(Keys.D8)
        Assert.Contains("Item 28", drawnItems(menu))
    End Sub

    ''' <summary>
    ''' The console lines feed the typed answers in order: 42 is taken, abc and the empty line each
    ''' give the default 7, and once the lines run out the string prompt gives its default x.
    ''' </summary>
    <Fact>
    Public Sub Menu_UserInputFallsBackToTheDefault()
        Dim menu As TMenu = menuOf(1)
        Console.SetIn(New IO.StringReader("42" & vbLf & "abc" & vbLf & vbLf & "1.5" & vbLf & "name" & vbLf))

        Assert.Equal(42, menu.getUserInp_Integer(7, "How many?"))
        Assert.Equal("How many?", GameState.Subtitles.Last())
        Assert.True(menu.userInputInProgress())
        Assert.Equal(TMenu.menuResult.none, menu.keyDown(Keys.NumPad2))
        Assert.Equal(7, menu.getUserInp_Integer(7))
        Assert.Equal(7, menu.getUserInp_Integer(7))
        Assert.Equal(1.5, menu.getUserInp_Float(2, , , 10))
        ' The last argument 2 cuts the typed "name" down to "na".
        Assert.Equal("na", menu.getUserInp_Str("x", , , 2))
        Assert.Equal("x", menu.getUserInp_Str("x"))
    End Sub

    <Fact>
    Public Sub Settings_ReadWriteAndDefaults()
        resetGame("")
        Dim settings As New CustomIniFile("")

        ' Reading a missing key gives its default and does not create the file.
        Assert.Equal("d", settings.settingsGetString("missing", "general", "d", False))
        Assert.False(IO.File.Exists("scripts/QuantumBreak.ini"))
        settings.WriteINIBool("bFlag", "General", True)
        settings.WriteINI("other", "second", "x")
        ' Section and key names match regardless of case, so this overwrites bFlag under
        ' [General], and the file keeps the first spelling of the section.
        settings.WriteINIBool("bFlag", "general", False)
        settings.WriteINI("hk", "general", "NoSuchKey")

        Assert.Equal("0", settings.settingsGetString("BFLAG", "general", "1", True))
        ' The value of hk names no key and is no number, so both readers fall back to their
        ' defaults.
        Assert.Equal(Keys.T, settings.settingsGetKey("hk", "general", Keys.T, True))
        Assert.Equal(2.0, settings.settingsGetDouble("hk", "general", 2.0, True))
        Assert.Equal({"[General]", "bFlag=0", "hk=NoSuchKey", "[second]", "other=x"}, IO.File.ReadAllLines("scripts/QuantumBreak.ini"))
    End Sub

End Class
