' Keeps a list of items for an on-screen game menu, moves a selection through it in response to
' key presses, and draws it every frame through the game's native calls. The host must pass key
' presses to keyDown and call menuTick once per frame. Both share index (the selected position in
' itens) and firstVisibleItemIndex (the top of a scroll window of maxItensOnScreen rows). The menu
' only reacts and draws between showMenu and closeMenu. The getUserInp_* prompts stamp
' userInputTimer, and keyDown ignores keys for 200 ms after that stamp.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA.Native

Public Class TMenu
    ''' <summary>
    ''' Display order is list order, and index, firstVisibleItemIndex and the search all count
    ''' positions in this list, not in the visible window.
    ''' </summary>
    Public itens As New List(Of TMenuItem)
    Public title As String
    Public index As Short = 0

    ''' <summary>
    ''' Extra lines drawn below the selected item's own description lines, whatever item is
    ''' selected.
    ''' </summary>
    Public menuDescription As New List(Of String)
    ''' <summary>
    ''' Row width as a fraction of the screen, passed to DRAW_RECT; menuTick copies it into a local
    ''' each frame.
    ''' </summary>
    Public width As Double = 0.2
    ''' <summary>
    ''' Only the Up key honours this; moving Down past the last item always wraps to the top.
    ''' </summary>
    Public bLoopList As Boolean = True

    Public userInputTimer As Date = Now()

    Public Sub New(ByVal sTitle As String)
        title = sTitle
    End Sub

    ''' <summary>
    ''' Returns the first item whose name matches, or Nothing. addItem only rejects duplicate
    ''' non-empty names, so several items may share the empty name.
    ''' </summary>
    Public Function findItem(ByVal sName As String) As TMenuItem
        For Each it In itens
            If it.name = sName Then Return it
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Retorna se algum input de sistema está ocupando o aguardando entrada do usuário
    ''' </summary>
    Public Function userInputInProgress() As Boolean
        ' True for 200 ms after the last getUserInp_* call stamped userInputTimer.
        Return Now.Subtract(userInputTimer).TotalMilliseconds < 200
    End Function

    ''' <summary>
    ''' Any text that Integer.TryParse rejects, such as "12a", an empty entry or a number too large
    ''' for Integer, gives iDefaultRes. sDefault only pre-fills the input box.
    ''' </summary>
    Public Function getUserInp_Integer(ByVal iDefaultRes As Integer, Optional sTitle As String = "", Optional sDefault As String = "", Optional iMaxchar As Integer = 10) As Integer
        userInputTimer = Now()

        If sTitle <> "" Then GTA.UI.ShowSubtitle(sTitle)
        Dim s = GTA.Game.GetUserInput(sDefault, iMaxchar)

        Dim iRes As Integer
        If Integer.TryParse(s, iRes) Then Return iRes
        Return iDefaultRes
    End Function
    ''' <summary>
    ''' Parsed with Double.TryParse, which follows the current culture's decimal separator;
    ''' unparsable text gives fDefaultRes.
    ''' </summary>
    Public Function getUserInp_Float(ByVal fDefaultRes As Double, Optional sTitle As String = "", Optional sDefault As String = "", Optional iMaxchar As Integer = 10) As Double
        userInputTimer = Now()

        If sTitle <> "" Then GTA.UI.ShowSubtitle(sTitle)
        Dim s = GTA.Game.GetUserInput(sDefault, iMaxchar)

        Dim iRes As Double
        If Double.TryParse(s, iRes) Then Return iRes
        Return fDefaultRes
    End Function
    Public Function getUserInp_Str(ByVal sDefaultRes As String, Optional sTitle As String = "", Optional sDefault As String = "", Optional iMaxchar As Integer = 10) As String
        userInputTimer = Now()

        If sTitle <> "" Then GTA.UI.ShowSubtitle(sTitle)
        Dim s = GTA.Game.GetUserInput(sDefault, iMaxchar)

        ' In VB, Nothing compares equal to "", so an empty or missing entry both fall back to
        ' sDefaultRes.
        If s <> "" Then Return s
        Return sDefaultRes
    End Function

    ''' <summary>
    ''' keyDown returns navigate for movement, an item's answerMode on Enter, and none otherwise.
    ''' </summary>
    Public Enum menuResult
        navigate
        selectItem
        none
    End Enum

    ''' <summary>
    ''' The user can type to do a quick search for an item
    ''' </summary>
    Public bSearchOnKeypress As Boolean = False
    ''' <summary>
    ''' Typed search prefix, kept lowercase. menuTick clears it once a second passes without a
    ''' search key.
    ''' </summary>
    Dim searchText As String = ""
    Dim searchTimer As DateTime = Now()

    ''' <summary>
    ''' When a key is pressed, the menu react and do something.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <returns></returns>
    Public Function keyDown(ByVal e As System.Windows.Forms.Keys) As menuResult

        'Does not act if the user is typing on chat or something. This is important
        If userInputInProgress() Then Return menuResult.none
        'it must works only when menu is open
        If bMenuOn Then
            'Search-On-Keypress support
            If bSearchOnKeypress Then
                ' ChrW turns the key code straight into a character, so letter keys arrive as
                ' uppercase and digit keys as '0'-'9'. Only those extend the search text; NumPad
                ' keys (96-105) would become '`' and lowercase letters.
                Dim c As Char = ChrW(e)
                If (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c) Then
                    searchText = searchText & c
                    Dim bFound As Boolean = False
                    searchText = searchText.ToLower()
                    ' A caption that starts with the text wins first; only if none does is any
                    ' caption containing it taken. If neither matches, index stays where it was.
                    For Each it In itens
                        If it.caption.ToLower().IndexOf(searchText) = 0 Then
                            index = itens.IndexOf(it)
                            bFound = True
                            Exit For
                        End If
                    Next
                    If Not bFound Then
                        For Each it In itens
                            If it.caption.ToLower().Contains(searchText) Then
                                index = itens.IndexOf(it)
                                Exit For
                            End If
                        Next
                    End If
                    ' The window moves only as far as it takes to show the match.
                    firstVisibleItemIndex = Math.Min(index, Math.Max(firstVisibleItemIndex, index - maxItensOnScreen + 1))
                    searchTimer = Now()
                ElseIf e = Keys.Back Then
                    ' Backspace only shortens the text and restarts the timer; the selection is
                    ' not searched again.
                    If searchText.Length > 0 Then searchText = searchText.Substring(0, searchText.Length - 1)
                    searchTimer = Now()
                End If
            End If

            ' Page Up moves by a single item, like NumPad8; the Up arrow only counts when
            ' bUpDownSupport is set.
            If e = Keys.NumPad8 OrElse (e = Keys.Up AndAlso bUpDownSupport) OrElse e = Keys.Prior Then
                index -= 1

                ' With 30 items and 25 rows, after a wrap to the last page (window 5), the window
                ' stays put until index reaches 5. From there, each step up lowers the window by
                ' one, down to 0.
                If index <= (itens.Count - maxItensOnScreen) AndAlso firstVisibleItemIndex > 0 Then
                    firstVisibleItemIndex -= 1
                End If

                ' With bLoopList off, index is left at -1. No row is highlighted then, and
                ' selectedItem or the next Down brings it back to 0.
                If index < 0 Then
                    If bLoopList Then
                        index = itens.Count - 1
                        firstVisibleItemIndex = Math.Max(0, itens.Count - maxItensOnScreen)
                    End If
                End If

                Return menuResult.navigate
            ElseIf e = Keys.NumPad2 OrElse (e = Keys.Down AndAlso bUpDownSupport) OrElse e = Keys.Next Then
                ' Page Down moves by a single item, like NumPad2.
                index += 1

                ' Moving past the last visible row shifts the window by one; moving past the last
                ' item goes back to the top. For example, with 30 items and 25 rows, index 25
                ' gives firstVisibleItemIndex 1, index 29 gives 5 (the last page, as the Up wrap
                ' shows it), and index 30 sets both back to 0.
                If index - firstVisibleItemIndex > Math.Min(itens.Count - 1, maxItensOnScreen - 1) Then
                    firstVisibleItemIndex += 1

                    ' On an empty list, index 1 passes the check above (1 > -1), so both values go
                    ' back to 0.
                    If index > itens.Count - 1 Then
                        index = 0
                        firstVisibleItemIndex = 0
                    End If
                End If

                Return menuResult.navigate
            ElseIf e = Keys.NumPad5 OrElse e = Keys.Enter Then
                ' Selecting the "close" item closes the menu but still returns its answerMode. An
                ' empty menu has nothing to select.
                If selectedItem() Is Nothing Then Return menuResult.none
                If selectedItem().name = "close" Then closeMenu()
                ' An item whose answerMode is set to navigate or none makes Enter count as
                ' something other than a selection.
                Return itens(index).answerMode
            ElseIf e = Keys.NumPad0 Then
                ' Closing with NumPad0 still falls through and returns none.
                closeMenu()
            End If
        End If
        Return menuResult.none
    End Function

    Public Function selectedItem() As TMenuItem
        ' Both statements belong to the single-line If, so the subtitle and the Nothing result
        ' come only from an empty list.
        If itens.Count = 0 Then GTA.UI.ShowSubtitle("No itens to show.") : Return Nothing
        ' An out-of-range index is reset to 0 here, as a side effect of reading the selection;
        ' firstVisibleItemIndex is not changed.
        If index < 0 OrElse index > itens.Count - 1 Then index = 0
        Return itens(index)
    End Function

    Public bUpDownSupport As Boolean = True 'if false, disables the default up and down control action
    ''' <summary>
    ''' Starts True, so the first tick with the menu closed re-enables every listed control once.
    ''' </summary>
    Dim disableKeyboard As Boolean = True
    Public bMenuOn As Boolean = False
    Dim lastMenuBlock As DateTime = Now()
    ''' <summary>
    ''' Set on each open tick so the closed branch calls toggleMenuControl(True) once, on the first
    ''' tick after closing.
    ''' </summary>
    Dim bAllowBaseMenuItemsTick As Boolean = False

    Public Sub closeMenu()
        bMenuOn = False
    End Sub

    Public Sub showMenu()
        GTA.Native.Function.Call(CType(9857172108909181906UL, Hash), GTA.Game.Player.Character, 0, 0)
        bMenuOn = True
    End Sub

    ''' <summary>
    ''' DRAW_RECT takes the rectangle's centre, which is why callers add half the width and height.
    ''' A Color.Empty argument, the default value, becomes black.
    ''' </summary>
    Shared Sub drawRect(xPerc As Double, yPerc As Double, wPerc As Double, hPerc As Double, col As Color)
        If col = Nothing Then col = Color.Black
        GTA.Native.Function.Call(Hash.DRAW_RECT, xPerc, yPerc, wPerc, hPerc, col.R, col.G, col.B, col.A)
    End Sub

    ''' <summary>
    ''' The style calls must come before the string is added and drawn, since _DRAW_TEXT draws
    ''' whatever text command was set up just before it. A default (empty) colour becomes white.
    ''' </summary>
    Shared Sub drawText(sText As String, xPerc As Double, yPerc As Double, Optional col As Color = Nothing, Optional centered As Boolean = False, Optional dropShadow As Boolean = True, Optional sizeCoef As Double = 0.3,
                       Optional font As Short = GTA.Font.ChaletLondon)
        If col = Nothing Then col = Color.White
        GTA.Native.Function.Call(CType(7412968334783068634UL, Hash), font) 'font
        GTA.Native.Function.Call(CType(560759698880214217UL, Hash), 0.0, sizeCoef) 'size
        GTA.Native.Function.Call(CType(13721100270610396226UL, Hash), col.R, col.G, col.B, col.A)
        GTA.Native.Function.Call(CType(13848372864960272523UL, Hash), centered)
        If dropShadow Then
            GTA.Native.Function.Call(CType(5070073224473199441UL, Hash), 1, 1, 1, 1, 1)
        Else
            GTA.Native.Function.Call(CType(5070073224473199441UL, Hash), 0, 0, 0, 0, 0)
        End If
        GTA.Native.Function.Call(CType(4906112297440653222UL, Hash), 0, 0, 0, 0, 0)
        GTA.Native.Function.Call(CType(2736978246810207435UL, Hash), "STRING")
        GTA.Native.Function.Call(Hash._ADD_TEXT_COMPONENT_STRING, sText)
        GTA.Native.Function.Call(Hash._DRAW_TEXT, xPerc, yPerc)
    End Sub

    ''' <summary>
    ''' Number of rows shown at once. keyDown uses it to scroll and menuVisibility uses it to pick
    ''' the rows.
    ''' </summary>
    Public maxItensOnScreen As Integer = 25
    ''' <summary>
    ''' Position in itens of the top row that is drawn.
    ''' </summary>
    Dim firstVisibleItemIndex As Integer = 0

    ''' <summary>
    ''' Draw the menu on screen
    ''' </summary>
    Public Sub menuTick()
        ' Any exception during a tick is dropped, and the next tick runs as usual.
        Try

            If bMenuOn Then
                ' These are disabled again on every open tick; the closed branch turns the same
                ' controls back on once.
                If bSearchOnKeypress Then
                    disableKeyboard = True

                    'Search-On-Keypress support
                    THelper.toggleControl(THelper.controls.INPUT_COVER, False)
                    THelper.toggleControl(THelper.controls.INPUT_TALK, False) 'Reload on keybord
                    THelper.toggleControl(THelper.controls.INPUT_PICKUP, False) 'Replaced by Y on interaction menu
                    THelper.toggleControl(THelper.controls.INPUT_RELOAD, False) 'Now it's Y as well
                    THelper.toggleControl(THelper.controls.INPUT_MELEE_ATTACK_LIGHT, False)
                    THelper.toggleControl(THelper.controls.INPUT_ENTER, False)

                    THelper.toggleControl(THelper.controls.INPUT_VEH_EXIT, False)
                    THelper.toggleControl(THelper.controls.INPUT_PARACHUTE_DEPLOY, False)
                    THelper.toggleControl(THelper.controls.INPUT_PARACHUTE_DETACH, False)

                    'filter crap
                    THelper.toggleControl(THelper.controls.INPUT_FRONTEND_PAUSE, False)
                    THelper.toggleControl(THelper.controls.INPUT_INTERACTION_MENU, False)

                    THelper.toggleControl(THelper.controls.INPUT_VEH_PREV_RADIO, False)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_NEXT_RADIO, False)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_RADIO_WHEEL, False)
                    THelper.toggleControl(THelper.controls.INPUT_CONTEXT, False)

                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_AUTO_RIFLE, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_HANDGUN, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_HEAVY, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_MELEE, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SHOTGUN, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SMG, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SNIPER, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SPECIAL, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_UNARMED, False)
                End If

                ' The search text is shown while it lasts, and it is cleared 1 s after the last
                ' letter, digit or backspace.
                If bSearchOnKeypress AndAlso searchText <> "" Then
                    GTA.UI.ShowSubtitle(searchText, 100)
                    If Now.Subtract(searchTimer).TotalMilliseconds > 1000 Then searchText = ""
                End If

                THelper.toggleMenuControl(Not bUpDownSupport)
                bAllowBaseMenuItemsTick = True

                If Now.Subtract(lastMenuBlock).TotalMilliseconds > 100 Then lastMenuBlock = Now()

                ' yRect is the row pitch and height the row height, leaving a 0.001 gap. With
                ' width 0.2, wRatio = 0.1 - 0.003 = 0.097, so the rect centre is at x 0.112 and
                ' its left edge at 0.012, just left of the text at 0.015. hRatio = 0.0135 - 0.002
                ' = 0.0115.
                Dim yRect As Double = 0.028
                Dim xBase As Double = 0.015
                Dim yBase As Double = 0.025
                Dim yBaseTitle As Double = yBase
                Dim yBaseCurrent As Double = yBase

                Dim xBase2 As Double = xBase
                Dim width As Double = Me.width
                Dim height As Double = 0.027
                Const hW As Double = 0.5
                Const hH As Double = 0.5
                Dim wRatio As Double = width * hW - 0.003
                Dim hRatio As Double = height * hH - 0.002


                ' A title reserves 1.5 rows, so the first item starts at 0.025 + 0.042 = 0.067.
                If title <> "" Then yBase += (yRect * 1.5)

                Dim curItem As TMenuItem = Nothing 'to know in which item our index is

                Dim visibleItens As New List(Of TMenuItem)
                ' FindAll keeps list order, so row i holds itens(firstVisibleItemIndex + i), which
                ' is what the comparison with index - firstVisibleItemIndex below relies on.
                visibleItens.AddRange(itens.FindAll(AddressOf menuVisibility))

                Dim it As TMenuItem 'curItem as member menu item
                Dim i As Short 'index number for the list itens

                For i = 0 To visibleItens.Count - 1
                    it = visibleItens(i)
                    ' The selected row is left blank here and drawn last, so its larger highlight
                    ' frame lies over its neighbours; yBaseCurrent remembers its y.
                    If index - firstVisibleItemIndex <> i Then
                        drawRect(xBase2 + wRatio, yBase + hRatio, width, height, Color.FromArgb(150, 0, 0, 0))
                        drawText(it.getCaption, xBase2, yBase)
                    Else
                        curItem = visibleItens(i)
                        yBaseCurrent = yBase
                    End If
                    yBase += yRect
                Next

                ' The description lines start right below the last visible row, at 0.7 row height
                ' and text size 0.21.
                If curItem IsNot Nothing Then
                    'Draws the current item description(s) if any
                    If curItem.description.Count > 0 Then
                        For Each s In curItem.description
                            drawRect(xBase2 + wRatio, yBase + hRatio, width, height * 0.7, Color.FromArgb(150, 0, 0, 0))
                            drawText(s, xBase2, yBase, Color.White, , , 0.21)
                            yBase += yRect
                        Next
                    End If
                End If

                'Draws the menu description (the one addressed directly by the menu itself on runtime)
                If menuDescription.Count > 0 Then
                    For Each s In menuDescription
                        drawRect(xBase2 + wRatio, yBase + hRatio, width, height * 0.7, Color.FromArgb(150, 0, 0, 0))
                        drawText(s, xBase2, yBase, Color.White, , , 0.21)
                        yBase += yRect
                    Next
                End If

                ' Four rectangles of shrinking size (black, coloured, black, then a white fill)
                ' stack into a bordered highlight centred on the selected row.
                If curItem IsNot Nothing Then

                    'Calculates the position of the current item: X and Y
                    yBase = yBaseCurrent

                    'draws a white rect for the current item
                    drawRect(xBase2 + wRatio, yBase + hRatio, width + 0.0085, height + 0.017, Color.FromArgb(200, 0, 0, 0))
                    drawRect(xBase2 + wRatio, yBase + hRatio, width + 0.005, height + 0.01, Color.FromArgb(200, 25, 200, 255))
                    drawRect(xBase2 + wRatio, yBase + hRatio, width + 0.0025, height + 0.005, Color.FromArgb(200, 0, 0, 0))

                    drawRect(xBase2 + wRatio, yBase + hRatio, width, height, Color.FromArgb(200, 255, 255, 255))

                    '...then draw the caption
                    drawText(selectedItem.getCaption, xBase2, yBase, Color.Black)
                End If

                ' The title is drawn last, centred on the first row position that the 1.5-row
                ' offset left free, and slightly wider than the rows.
                If title <> "" Then
                    drawRect(xBase2 + wRatio, yBaseTitle + hRatio, width * 1.045, height * 1.55, Color.FromArgb(200, 0, 0, 0))
                    drawRect(xBase2 + wRatio, yBaseTitle + hRatio, width * 1.015, height * 1.15, Color.FromArgb(200, 255, 255, 255))
                    drawText(title, xBase - wRatio * 0.02, yBaseTitle - hRatio * 0.3, Color.Black, , , 0.4)
                End If
            Else
                If bAllowBaseMenuItemsTick Then
                    bAllowBaseMenuItemsTick = False
                    THelper.toggleMenuControl(True)
                End If

                ' disableKeyboard is cleared at the end, so this runs once per close. It is raised
                ' again only while the menu is open with search on.
                If disableKeyboard Then
                    THelper.toggleControl(THelper.controls.INPUT_COVER, True)
                    THelper.toggleControl(THelper.controls.INPUT_TALK, True) 'Reload on keybord
                    THelper.toggleControl(THelper.controls.INPUT_PICKUP, True) 'Replaced by Y on interaction menu
                    THelper.toggleControl(THelper.controls.INPUT_RELOAD, True) 'Now it's Y as well
                    THelper.toggleControl(THelper.controls.INPUT_MELEE_ATTACK_LIGHT, True)
                    THelper.toggleControl(THelper.controls.INPUT_ENTER, True)

                    THelper.toggleControl(THelper.controls.INPUT_VEH_EXIT, True)
                    THelper.toggleControl(THelper.controls.INPUT_PARACHUTE_DEPLOY, True)
                    THelper.toggleControl(THelper.controls.INPUT_PARACHUTE_DETACH, True)

                    'filter crap
                    THelper.toggleControl(THelper.controls.INPUT_FRONTEND_PAUSE, True)
                    THelper.toggleControl(THelper.controls.INPUT_INTERACTION_MENU, True)

                    THelper.toggleControl(THelper.controls.INPUT_VEH_PREV_RADIO, True)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_NEXT_RADIO, True)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_RADIO_WHEEL, True)
                    THelper.toggleControl(THelper.controls.INPUT_CONTEXT, True)

                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_AUTO_RIFLE, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_HANDGUN, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_HEAVY, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_MELEE, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SHOTGUN, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SMG, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SNIPER, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SPECIAL, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_UNARMED, True)

                    disableKeyboard = False
                End If
            End If
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Keeps items whose position lies in the window; with the window at 5 and 25 rows, positions 5
    ''' to 29. IndexOf scans the list, so each tick does one scan per item.
    ''' </summary>
    Private Function menuVisibility(item As TMenuItem) As Boolean
        Dim itemIndex As Integer = itens.IndexOf(item)
        If itemIndex >= firstVisibleItemIndex AndAlso itemIndex < firstVisibleItemIndex + maxItensOnScreen Then
            Return True
        Else
            Return False
        End If
    End Function

    'Add a given TMenuItem on menu
    Public Function addItem(ByVal sName As String, ByVal sCaption As String, Optional ByVal sValue As String = "", Optional ByVal index As Integer = -1) As TMenuItem
        ' Cleared first so a rejected duplicate name leaves latestItemCreated as Nothing, matching
        ' the return value.
        latestItemCreated = Nothing
        If sName <> "" Then
            For Each mit In itens
                If mit.name = sName Then Return Nothing
            Next
        End If
        Dim newMenuItem As New TMenuItem(sName, sCaption)
        If index < 0 Then
            itens.Add(newMenuItem)
        Else
            itens.Insert(index, newMenuItem)
        End If

        latestItemCreated = newMenuItem
        newMenuItem.value = sValue
        Return latestItemCreated
    End Function

    ''' <summary>
    ''' Last item returned by addItem, or Nothing after a rejected add.
    ''' </summary>
    Public latestItemCreated As TMenuItem = Nothing

    ''' <summary>
    ''' One menu entry: name identifies it for findItem and the "close" check, caption and value
    ''' make up the displayed text, and description lines are drawn while it is selected.
    ''' </summary>
    Public Class TMenuItem
        Public name As String
        Public caption As String
        Public value As String

        Public description As New List(Of String)
        ''' <summary>
        ''' keyDown returns this when the item is chosen with Enter or NumPad5.
        ''' </summary>
        Public answerMode As menuResult = menuResult.selectItem

        Public obj As Object 'other data, can save anything

        Public latestItemCreated As TMenuItem = Nothing

        ''' <summary>
        ''' Constructor of the TMenuItem class
        ''' </summary>
        ''' <param name="sName">Item internal name</param>
        ''' <param name="sCaption">Item caption (visible name)</param>
        Public Sub New(sName As String, sCaption As String)
            name = sName
            caption = sCaption
        End Sub

        ''' <summary>
        ''' Returns the capition + the value
        ''' </summary>
        ''' <returns></returns>
        Public Function getCaption() As String
            ' The value is appended with no separator: caption "Speed: " and value "10" give
            ' "Speed: 10", while "Speed" gives "Speed10". A value of Nothing counts as empty in
            ' VB.
            If value <> "" Then Return caption & value Else Return caption
        End Function

    End Class
End Class
