' Keeps a paged list menu drawn on screen each game tick and turns keyboard and controller input
' into navigation, selection or value-change results. Items are built onto LatestPage with AddItem
' or InsertItem, and InsertItem can open a further page, after which OnTick adds its extra entries
' to the start and end of each page. HandleKey moves CurrentPage.index and passes overflow to
' GoPrevious and GoNext, which switch pages or wrap and rebuild pageCaption. SaveIndex and
' OpenMenu close and reopen the menu around a stored index, and the ParentMenu link lets Back hand
' control to the parent. OnTick reads this shared state to draw rows, descriptions, extra lines
' and the title, and to disable or restore game controls.
Imports GTA
Imports GTA.Native
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class ItemMenu

    ''' <summary>
    ''' Width of each row box as a fraction of screen width; OnTick places each box centre half this
    ''' width to the right of the text's left edge.
    ''' </summary>
    Public BoxWidth As Double
    Public DefaultPageName As String
    ''' <summary>
    ''' Set by the three input dialogs; IsInputCoolingDown makes HandleKey ignore keys for 200 ms
    ''' after it.
    ''' </summary>
    Public LastInputTime As DateTime
    ''' <summary>
    ''' When set, letter and digit keys jump to matching captions, and OnTick disables a set of game
    ''' controls every tick.
    ''' </summary>
    Public SearchEnabled As Boolean 'enabled

    ''' <summary>
    ''' Lowercased search text built by HandleKey; OnTick clears it one second after lastSearchTime.
    ''' </summary>
    Private searchText As String
    Private lastSearchTime As DateTime
    ''' <summary>
    ''' When off, the Up and Down arrows are not navigation keys, so only Page Up, Page Down and the
    ''' numpad keys move the selection.
    ''' </summary>
    Public ArrowKeysEnabled As Boolean
    ''' <summary>
    ''' Records that OnTick disabled the search-time controls, so the closed branch re-enables them
    ''' only once.
    ''' </summary>
    Private controlsDisabled As Boolean
    Public ParentMenu As ItemMenu
    ''' <summary>
    ''' Page suffix appended to the title, rebuilt by GoPrevious, GoNext and InsertItem, and empty
    ''' when there is a single page.
    ''' </summary>
    Private pageCaption As String
    Public IsOpen As Boolean
    ''' <summary>
    ''' Index stored by SaveIndex and put back by OpenMenu.
    ''' </summary>
    Private savedIndex As Integer
    ''' <summary>
    ''' When set, HandleKey swallows the next key and clears the flag; a child menu sets it on its
    ''' parent before reopening the parent.
    ''' </summary>
    Public GoBackRequested As Boolean
    Public LastKeyTime As DateTime
    ''' <summary>
    ''' Compared by InsertItem with the running item total to decide when a new page starts.
    ''' </summary>
    Public ExpectedItemCount As Integer
    Public Pages As List(Of MenuPage)

    ''' <summary>
    ''' Scales row spacing and the item and title text size in OnTick.
    ''' </summary>
    Private menuScale As Double
    ''' <summary>
    ''' Set when InsertItem opens a page; OnTick then adds its start and end entries to pages that
    ''' lack them.
    ''' </summary>
    Private needsNavItems As Boolean
    ''' <summary>
    ''' Fade level of the controller hint: 1 is invisible and 0 is fully shown.
    ''' </summary>
    Private hintFade As Double
    ''' <summary>
    ''' Last tick a controller was in use; controller inputs stay disabled for 500 ms after it.
    ''' </summary>
    Private lastControllerTime As DateTime
    Public HighlightColor As Color
    ''' <summary>
    ''' CurrentPage is the page drawn and navigated, while LatestPage receives new items; ResetMenu
    ''' makes them the same page.
    ''' </summary>
    Public CurrentPage As MenuPage
    Public LatestPage As MenuPage
    ''' <summary>
    ''' Every item passed through AddItem; InsertItem uses this list to refill a newly opened page.
    ''' </summary>
    Public AllItems As List(Of MenuItem)
    Public MenuControlsHidden As Boolean
    Public LeftOffset As Double
    Public TopOffset As Double
    Public WrapAround As Boolean
    ''' <summary>
    ''' Extra text lines drawn below the item list and description on every tick.
    ''' </summary>
    Public ExtraLines As List(Of String)
    ''' <summary>
    ''' Results returned by HandleKey: navigate and none come from HandleKey itself, while Enter
    ''' returns the selected item's answerMode.
    ''' </summary>
    Enum MenuResult
        navigate
        selectItem
        none
        valuesInc
        valuesDec
    End Enum

    ''' <summary>
    ''' True within 200 ms of an input dialog, so keys that arrive right after it are ignored.
    ''' </summary>
    Public Function IsInputCoolingDown() As Boolean
        Return (Now.Subtract(LastInputTime).TotalMilliseconds < 200)
    End Function

    ''' <summary>
    ''' Looks only at CurrentPage and compares each item name with AnimNames.ek.
    ''' </summary>
    Public Function ContainsSpecialItem() As Boolean
        For Each item In CurrentPage.itens
            If (item.name = AnimNames.ek) Then
                Return True
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' Shows the optional subtitle, opens the game's text input with sDefault and at most iMaxchar
    ''' characters, and returns the parsed integer. Text that does not parse, such as an empty
    ''' answer or "12a", gives iDefaultRes. It also refreshes LastInputTime.
    ''' </summary>
    Public Function GetIntInput(ByVal iDefaultRes As Integer, Optional ByVal sTitle As String = "", Optional ByVal sDefault As String = "", Optional ByVal iMaxchar As Integer = 10) As Integer
        LastInputTime = Now

        Dim sInput As String
        If (sTitle <> "") Then GTA.UI.ShowSubtitle(sTitle)
        sInput = Game.GetUserInput(sDefault, iMaxchar)
        Dim iRes As Integer
        If (Integer.TryParse(sInput, iRes) = True) Then
            Return iRes
        Else
            Return iDefaultRes
        End If
    End Function
    ''' <summary>
    ''' Follows the same flow as GetIntInput but parses with Double.TryParse, which uses the current
    ''' culture, so "1.5" can fail where a comma is the decimal separator and then gives
    ''' fDefaultRes.
    ''' </summary>
    Public Function GetFloatInput(
  ByVal fDefaultRes As Double, Optional ByVal sTitle As String = "", Optional sDefault As String = "", Optional ByVal iMaxchar As Integer = 10) As Double
        LastInputTime = Now
        Dim sInput As String
        If (sTitle <> "") Then GTA.UI.ShowSubtitle(sTitle)
        sInput = Game.GetUserInput(sDefault, iMaxchar)
        Dim fRes As Double
        If (Double.TryParse(sInput, fRes) = True) Then
            Return fRes
        Else
            Return fDefaultRes
        End If
    End Function
    ''' <summary>
    ''' Returns the typed text unless it is empty, in which case it returns sDefaultRes; the
    ''' subtitle stays up for 5000 ms here.
    ''' </summary>
    Public Function GetStringInput(ByVal sDefaultRes As String, Optional ByVal sTitle As String = "", Optional sDefaultOpt As String = "", Optional ByVal iMaxchar As Integer = 10) As String
        LastInputTime = Now

        If (sTitle <> "") Then GTA.UI.ShowSubtitle(sTitle, 5000)
        Dim toReturn As String = Game.GetUserInput(sDefaultOpt, iMaxchar)
        If (toReturn <> "") Then Return toReturn
        Return sDefaultRes
    End Function

    ''' <summary>
    ''' Handles one key, and only while IsOpen; otherwise it returns none. Search typing runs first,
    ''' and then the same key still goes through the navigation checks.
    ''' </summary>
    Public Function HandleKey(keyCode As System.Windows.Forms.Keys) As MenuResult
        Dim typedChar As Char
        If (IsOpen) Then
            If (IsInputCoolingDown()) Then Return MenuResult.none
            ' A pending GoBackRequested consumes this key and clears itself; keys within 500 ms of
            ' LastKeyTime are dropped without changing anything.
            If (GoBackRequested OrElse Now.Subtract(LastKeyTime).TotalMilliseconds < 500) Then
                GoBackRequested = False
                Return MenuResult.none
            End If
            If (SearchEnabled) Then
                ' Keys codes for A–Z and D0–D9 equal the character codes of 'A'–'Z' and '0'–'9',
                ' so ChrW turns those keys into the typed character. The numpad keys give
                ' lowercase letters and are left to navigation.
                typedChar = ChrW(keyCode)
                ' Uppercase letters and digits are appended and the whole text is lowercased. The
                ' first caption that starts with the text wins, else the first caption that
                ' contains it. With the captions "Dance" and "Sit", typing A then N gives "an"; no
                ' caption starts with it, so "Dance" is selected.
                If (Char.IsUpper(typedChar) OrElse Char.IsNumber(typedChar)) Then
                    searchText &= typedChar
                    Dim foundSomething As Boolean = False
                    searchText = searchText.ToLower()
                    For Each item In CurrentPage.itens
                        If (item.caption.ToLower().IndexOf(searchText) = 0) Then
                            CurrentPage.index = CurrentPage.itens.IndexOf(item)
                            foundSomething = True
                            Exit For
                        End If
                    Next
                    If (foundSomething = False) Then
                        For Each item In CurrentPage.itens
                            If (item.caption.ToLower().Contains(searchText)) Then
                                CurrentPage.index = CurrentPage.itens.IndexOf(item)
                                Exit For
                            End If
                        Next
                    End If
                    lastSearchTime = Now
                ElseIf (keyCode = Keys.Back) Then
                    If (searchText.Length > 0) Then searchText = searchText.Substring(0, searchText.Length - 1)
                    lastSearchTime = Now
                End If
            End If

            ' Up-type keys move up one row; going below 0 calls GoPrevious with this key, which is
            ' not Left, so it wraps or clamps within the page instead of changing page. With 5
            ' items at index 0, Up gives -1, which becomes 4 with WrapAround or 0 without.
            If (keyCode = Keys.Prior OrElse keyCode = Keys.NumPad8 OrElse (keyCode = Keys.Up AndAlso ArrowKeysEnabled)) Then
                CurrentPage.index -= 1
                If (CurrentPage.index < 0) Then
                    GoPrevious(keyCode)
                End If
                Return MenuResult.navigate
            ElseIf (keyCode = Keys.Next OrElse keyCode = Keys.NumPad2 OrElse (keyCode = Keys.Down AndAlso ArrowKeysEnabled)) Then
                CurrentPage.index += 1
                If (CurrentPage.index > CurrentPage.itens.Count - 1) Then
                    GoNext(keyCode)
                End If
                Return MenuResult.navigate
            ElseIf (keyCode = Keys.Enter OrElse keyCode = Keys.NumPad5) Then
                If (GetCurrentItem().name = AnimNames.em) Then
                    SaveIndex()
                    If (ParentMenu IsNot Nothing) Then ParentMenu.OpenMenu()
                ElseIf (GetCurrentItem().name = AnimNames.eo) Then
                    GoPrevious(Keys.Left)
                    Return MenuResult.navigate
                ElseIf (GetCurrentItem().name = AnimNames.eq) Then
                    GoNext(Keys.Right)
                    Return MenuResult.navigate
                End If
                Return CurrentPage.itens(CurrentPage.index).answerMode

            ElseIf (keyCode = Keys.Left OrElse keyCode = Keys.NumPad4) Then
                If (CurrentPage.itens(CurrentPage.index).answerMode = MenuResult.valuesInc OrElse CurrentPage.itens(CurrentPage.index).answerMode = MenuResult.valuesDec) Then
                    Return MenuResult.valuesDec
                Else
                    GoPrevious(keyCode)
                    Return MenuResult.navigate
                End If
            ElseIf (keyCode = Keys.Right OrElse keyCode = Keys.NumPad6) Then
                If (CurrentPage.itens(CurrentPage.index).answerMode = MenuResult.valuesInc OrElse CurrentPage.itens(CurrentPage.index).answerMode = MenuResult.valuesDec) Then
                    Return MenuResult.valuesInc
                Else
                    GoNext(keyCode)
                    Return MenuResult.navigate
                End If
            ElseIf (keyCode = Keys.NumPad0 OrElse keyCode = Keys.Back) Then
                SaveIndex()
                If (ParentMenu IsNot Nothing) Then
                    ParentMenu.GoBackRequested = True
                    ParentMenu.OpenMenu()
                End If
                Return MenuResult.navigate
            End If
        End If
        Return MenuResult.none
    End Function
    ''' <summary>
    ''' Handles overflow above the first row and Left page turns. With one page only an index below
    ''' 0 is corrected: it goes to the last row with WrapAround, else to row 0. With several pages,
    ''' Left moves to the last row of the previous page, and from the first page it wraps to the
    ''' last page or stays on row 0. Any other key keeps the page and wraps or clamps the row.
    ''' </summary>
    Private Sub GoPrevious(ByVal key As System.Windows.Forms.Keys)
        Dim iIndex As Integer = Pages.IndexOf(CurrentPage)
        If (Pages.Count > 1) Then
            pageCaption = AnimNames.es & CStr(iIndex + 1) & AnimNames.ᠳ & CStr(Pages.Count) & AnimNames.ev
        Else
            pageCaption = ""
        End If
        Dim goToPrevious As Boolean = (key = (Keys.Left) OrElse key = (Keys.NumPad4))
        If (Pages.Count = 1) Then
            If (CurrentPage.index < 0) Then
                If (WrapAround) Then
                    CurrentPage.index = (CurrentPage.itens.Count - 1)
                Else
                    CurrentPage.index = (0)
                End If
            End If
        Else
            If (goToPrevious) Then
                iIndex -= 1
                If (iIndex < 0) Then
                    If (WrapAround) Then
                        iIndex = (Pages.Count - 1)
                        CurrentPage = Pages(iIndex)
                        CurrentPage.index = (CurrentPage.itens.Count - 1)
                    Else
                        ' Without wrap the first page stays current, so iIndex returns to 0 for
                        ' the caption.
                        iIndex = (0)
                        CurrentPage.index = (0)
                    End If
                Else
                    CurrentPage = Pages(iIndex)
                    CurrentPage.index = (CurrentPage.itens.Count - 1)
                End If
            Else
                If (WrapAround) Then
                    CurrentPage.index = (CurrentPage.itens.Count - 1)
                Else
                    CurrentPage.index = (0)
                End If
            End If
            ' The caption uses the new position: moving left from page 1 of 3 with WrapAround puts
            ' 3 and 3 between the AnimNames parts.
            If (Pages.Count > 1) Then
                pageCaption = AnimNames.ey & CStr(iIndex + 1) & AnimNames.ez & CStr(Pages.Count) & AnimNames.ᠡ
            Else
                pageCaption = ""
            End If
        End If
    End Sub
    ''' <summary>
    ''' Mirrors GoPrevious for overflow past the last row and for Right page turns. The next page
    ''' opens on row 0, and the last page wraps to row 0 of the first page with WrapAround; without
    ''' it, the last page stays current on its final row.
    ''' </summary>
    Private Sub GoNext(ByVal key As System.Windows.Forms.Keys)
        Dim iIndex As Integer = Pages.IndexOf(CurrentPage)
        If (Pages.Count > 1) Then
            pageCaption = AnimNames.ᠣ & CStr(iIndex + 1) & AnimNames.ᠥ & CStr(Pages.Count) & AnimNames.ᠧ
        Else
            pageCaption = ""
        End If
        Dim goToNext As Boolean = (key = (Keys.Right) OrElse key = (Keys.NumPad6))
        If (Pages.Count = 1) Then
            If (CurrentPage.index > (CurrentPage.itens.Count - 1)) Then
                If (WrapAround) Then
                    CurrentPage.index = (0)
                Else
                    CurrentPage.index = (CurrentPage.itens.Count - 1)
                End If
            End If
        Else
            If (goToNext) Then
                iIndex += 1
                If (iIndex > Pages.Count - 1) Then
                    If (WrapAround) Then
                        iIndex = (0)
                        CurrentPage = Pages(iIndex)
                        CurrentPage.index = (0)
                    Else
                        iIndex = (Pages.Count - 1)
                        ' Stays on the last page, pointing at its final row.
                        CurrentPage.index = (CurrentPage.itens.Count - 1)
                    End If
                Else
                    CurrentPage = Pages(iIndex)
                    CurrentPage.index = (0)
                End If
            Else
                If (WrapAround) Then
                    CurrentPage.index = (0)
                Else
                    CurrentPage.index = (CurrentPage.itens.Count - 1)
                End If
            End If
            If (Pages.Count > 1) Then
                pageCaption = AnimNames.ᠩ & CStr(iIndex + 1) & AnimNames.ᠫ & CStr(Pages.Count) & AnimNames.ᠭ
            Else
                pageCaption = ""
            End If
        End If
    End Sub
    ''' <summary>
    ''' An empty page shows a subtitle and returns Nothing. An index outside the list is reset to 0
    ''' before the item is read, so callers get the first row after an out-of-range move.
    ''' </summary>
    Public Function GetCurrentItem() As MenuItem
        If (CurrentPage.itens.Count = 0) Then
            UI.ShowSubtitle(AnimNames.ᠯ)
            Return Nothing
        End If
        If (CurrentPage.index < 0 OrElse CurrentPage.index > CurrentPage.itens.Count - 1) Then CurrentPage.index = (0)
        Return CurrentPage.itens(CurrentPage.index)
    End Function
    ''' <summary>
    ''' Records the index only when the menu was open, so a second call keeps the first saved value.
    ''' </summary>
    Public Sub SaveIndex()
        If (IsOpen) Then
            IsOpen = (False)
            savedIndex = CurrentPage.index
        End If
    End Sub
    ''' <summary>
    ''' Restores the saved index and opens the menu. With several pages, positions 0 and last, where
    ''' OnTick inserts its extra entries, move one step inward: with 6 items, 0 becomes 1 and 5
    ''' becomes 4. Min and Max keep tiny pages in range, so a single item stays at 0.
    ''' </summary>
    Public Sub OpenMenu()
        Native.Function.Call(CType(&H88CBB5CEB96B7BD2UL, Hash), Game.Player.Character, 0, 0)
        CurrentPage.index = (savedIndex)
        If (Pages.Count > 1) Then
            If (CurrentPage.index = 0) Then
                CurrentPage.index = (System.Math.Min(1, CurrentPage.itens.Count - 1))
            ElseIf (CurrentPage.index = CurrentPage.itens.Count - 1) Then
                CurrentPage.index = (System.Math.Max(0, CurrentPage.itens.Count - 2))
            End If
        End If
        IsOpen = (True)
    End Sub
    ''' <summary>
    ''' Draws a filled box through DRAW_RECT, whose x and y give the box centre as screen fractions;
    ''' a default Color falls back to black.
    ''' </summary>
    Public Shared Sub DrawRectangle(ByVal xPerc As Double, ByVal yPerc As Double, ByVal wPerc As Double, ByVal hPerc As Double, ByVal col As Color)
        If (col = Nothing) Then col = Color.Black
        Native.Function.Call(Hash.DRAW_RECT, xPerc, yPerc, wPerc, hPerc, col.R, col.G, col.B, col.A)
    End Sub
    ''' <summary>
    ''' Wraps text the same way DrawText does and returns only the number of lines; with no As
    ''' clause the count comes back as Object.
    ''' </summary>
    Public Shared Function SplitTextLines(ByVal sText As String, Optional ByVal bIgnoreVBNewLine As Boolean = True)
        Dim lines As List(Of String) = New List(Of String)
        Dim line As String = ""
        Dim hasFoundSpace As Boolean
        ' The flag chooses which replacement is applied to the text before wrapping.
        If (bIgnoreVBNewLine) Then
            sText = sText.Replace(AnimNames.ᠱ, AnimNames.ᡵ)
        Else
            sText = sText.Replace(AnimNames.ᡃ, AnimNames.ᡅ)
        End If
        ' Each character is appended unless it is the skipped one. Once a line passes 80
        ' characters or the marker character appears, a break character ends the line at once.
        ' Otherwise hasFoundSpace waits, and the line keeps growing until the next break character
        ' stores it.
        hasFoundSpace = False
        For Each c As String In sText
            If (c <> AnimNames.ᡇ) Then
                line &= c
            End If

            If (line.Length > 80 OrElse c = AnimNames.ᡉ) Then
                If (c = AnimNames.ᡋ OrElse c = AnimNames.ᡍ) Then
                    hasFoundSpace = (False)
                    lines.Add(line)
                    line = ""
                ElseIf (Not hasFoundSpace) Then
                    hasFoundSpace = True
                End If
            End If
            If (hasFoundSpace AndAlso (c = AnimNames.ᡏ OrElse c = AnimNames.ᡑ)) Then
                hasFoundSpace = (False)
                lines.Add(line)
                line = ""
            End If
        Next
        ' Leftover text becomes the last line; if it contains the given substring, an extra line
        ' is added before it and the substring is replaced.
        If (line <> "") Then
            If (line.Contains(AnimNames.ᡓ)) Then
                lines.Add(AnimNames.ᡕ)
                line = line.Replace(AnimNames.ᡗ, AnimNames.ᡳ)
            End If
            lines.Add(line)
            line = ""
        End If
        Return lines.Count

    End Function

    ''' <summary>
    ''' Splits the text exactly like SplitTextLines, then draws each line below the previous one at
    ''' xPerc with the given colour, font, scale, centring and shadow.
    ''' </summary>
    Public Shared Sub DrawText(ByVal sText As String, ByVal xPerc As Double, ByVal yPerc As Double, Optional ByVal col As Color = Nothing, Optional ByVal centered As Boolean = False, Optional ByVal dropShadow As Boolean = True, Optional ByVal sizeCoef As Double = 0.3, Optional ByVal font As Short = 0, Optional ByVal bIgnoreVBNewLine As Boolean = True)
        If (col = Nothing) Then col = Color.White
        Dim lines As List(Of String) = New List(Of String)
        Dim line As String = ""
        Dim hasFoundSpace As Boolean
        If (bIgnoreVBNewLine) Then
            sText = sText.Replace(AnimNames.ᡛ, AnimNames.ᡝ)
        Else
            sText = sText.Replace(AnimNames.ᡟ, AnimNames.ᡡ)
        End If
        hasFoundSpace = (False)
        For Each c As String In sText
            If (c <> AnimNames.ᡣ) Then
                line &= c
            End If

            If (line.Length > 80 OrElse c = AnimNames.ᡥ) Then
                If (c = AnimNames.ᡧ OrElse c = AnimNames.ᡩ) Then
                    hasFoundSpace = (False)
                    lines.Add(line)
                    line = ""
                ElseIf (Not hasFoundSpace) Then
                    hasFoundSpace = (True)
                End If
            End If
            If (hasFoundSpace AndAlso (c = AnimNames.ᡫ OrElse c = AnimNames.ᡭ)) Then
                hasFoundSpace = (False)
                lines.Add(line)
                line = ""
            End If
        Next
        If (line <> "") Then
            If (line.Contains(AnimNames.ᡯ)) Then
                lines.Add(AnimNames.ᡱ)
                line = line.Replace(AnimNames.ᢵ, AnimNames.ᢃ)
            End If
            lines.Add(line)
            line = ""
        End If

        ' Each line is drawn sizeCoef * 0.07 below the previous one; at the default 0.3 that is
        ' 0.021 of screen height.
        Dim lineOffset As Double = 0.0
        For Each s In lines
            ' Font, scale, colour, centring, shadow and edge are set again for each line ahead of
            ' its draw call.
            Native.Function.Call(Hash.SET_TEXT_FONT, font)
            Native.Function.Call(Hash.SET_TEXT_SCALE, 0.0, sizeCoef)
            ' SetTextColour(r, g, b, a)
            Native.Function.Call(Hash.SET_TEXT_COLOUR, col.R, col.G, col.B, col.A)

            ' SetTextCentre(centered)
            Native.Function.Call(Hash.SET_TEXT_CENTRE, centered)
            If (dropShadow) Then

                ' SetTextDropshadow(distance, r, g, b, a)
                Native.Function.Call(Hash.SET_TEXT_DROPSHADOW, 1, 1, 1, 1, 1)
            Else
                ' SetTextDropshadow(distance, r, g, b, a)
                Native.Function.Call(Hash.SET_TEXT_DROPSHADOW, 0, 0, 0, 0, 0)
            End If

            ' SetTextEdge(p0, r, g, b, a)
            Native.Function.Call(Hash.SET_TEXT_EDGE, 0, 0, 0, 0, 0)

            ' DrawText(x, y)
            Native.Function.Call(Hash._SET_TEXT_ENTRY, AnimNames.fc)
            ' The line is passed as a string component of the AnimNames.fc entry and drawn at the
            ' offset position.
            Native.Function.Call(Hash._ADD_TEXT_COMPONENT_STRING, s)
            Native.Function.Call(Hash._DRAW_TEXT, xPerc, yPerc + lineOffset)
            lineOffset += sizeCoef * 0.07
        Next

    End Sub

    ''' <summary>
    ''' Replaces all pages with one new page built from DefaultPageName and clears AllItems, so
    ''' InsertItem's running count restarts.
    ''' </summary>
    Public Sub ResetMenu()
        CurrentPage = New MenuPage(DefaultPageName)
        LatestPage = CurrentPage
        Pages.Clear()
        Pages.Add(CurrentPage)
        AllItems.Clear()
    End Sub
    ''' <summary>
    ''' Draws three hint lines in a box at the lower right that fade in while a controller stays in
    ''' use. hintFade is set to 1 when no controller is used and drops by 0.05 each tick. The text
    ''' alpha, 255 * (1 - hintFade), therefore rises from 0 to 255 over about 20 ticks, and the box
    ''' alpha rises to 150.
    ''' </summary>
    Private Sub DrawControllerHint()
        Dim col As Color
        Dim yDefault As Double = 0.84
        Dim xDefault As Double = 0.835
        ' Nothing compares as 0 for a Double, so this runs while the fade is positive and snaps
        ' the fade to 0 below 0.001.
        If (hintFade > Nothing) Then
            hintFade -= 0.05
            If (hintFade < 0.001) Then hintFade = Nothing
        End If
        col = Color.FromArgb(CInt(255 * (1 - (hintFade / 1))), 255, 255, 255)
        ' The box centre sits 0.094 right of and 0.0435 below the text start, covering the three
        ' lines at y 0.84, 0.88 and 0.905.
        DrawRectangle(xDefault + 0.094, yDefault + 0.0435, 0.2, 0.1, Color.FromArgb(CInt(150 * (1 - (hintFade / 1))), 0, 0, 0))

        DrawText(AnimNames.ᢇ, xDefault, yDefault, col, False, True, 0.3)
        yDefault += 0.04
        DrawText(AnimNames.ᢉ, xDefault, yDefault, col, False, True, 0.3)
        yDefault += 0.025
        DrawText(AnimNames.ᢋ, xDefault, yDefault, col, False, True, 0.3)

    End Sub
    ''' <summary>
    ''' Blocks the phone-direction, sprint, radio, character wheel and cinematic camera inputs.
    ''' OnTick reads the phone directions and the cinematic camera as menu keys through
    ''' isDisabledButtonJustPressed.
    ''' </summary>
    Private Sub DisableControllerControls()
        Call THelper.toggleControl(THelper.controls.INPUT_CELLPHONE_DOWN, False)
        Call THelper.toggleControl(THelper.controls.INPUT_CELLPHONE_UP, False)
        Call THelper.toggleControl(THelper.controls.INPUT_CELLPHONE_RIGHT, False)
        Call THelper.toggleControl(THelper.controls.INPUT_CELLPHONE_LEFT, False)
        Call THelper.toggleControl(THelper.controls.INPUT_SPRINT, False)
        Call THelper.toggleControl(THelper.controls.INPUT_VEH_NEXT_RADIO, False)
        Call THelper.toggleControl(THelper.controls.INPUT_VEH_PREV_RADIO, False)
        Call THelper.toggleControl(THelper.controls.INPUT_VEH_RADIO_WHEEL, False)
        Call THelper.toggleControl(THelper.controls.INPUT_CHARACTER_WHEEL, False)
        Call THelper.toggleControl(THelper.controls.INPUT_VEH_CIN_CAM, False)
    End Sub
    ''' <summary>
    ''' Runs every tick. While open it adds pending page entries, turns controller buttons into
    ''' keys, disables controls and draws the menu; while closed it restores what it changed.
    ''' </summary>
    Public Sub OnTick()
        Dim i As Short
        Dim item As MenuItem
        Dim xDefault As Double
        Dim rowStep As Double
        Dim postYStart As Double
        Dim rowHeight As Double
        Dim sizeOffset As Double
        Dim sizeDescY As Double
        Dim titleY As Double
        Dim selectedY As Double
        Dim itemSelected As MenuItem = Nothing
        ' For 500 ms after the last controller tick the controller inputs stay blocked, even once
        ' the menu has closed.
        If (Now.Subtract(lastControllerTime).TotalMilliseconds < 500) Then
            DisableControllerControls()
        End If

        ' Any exception in the tick is caught and dropped, so the rest of that tick's drawing is
        ' skipped.
        Try
            If (IsOpen) Then
                ' Runs once per flag: each page gets entries named by two AnimNames constants at
                ' its start and end unless they are already there, both in HighlightColor.
                ' Comparing Pages.Count with Nothing means more than 0.
                If (needsNavItems) Then
                    needsNavItems = (False)
                    If (Pages.Count > Nothing) Then
                        For Each page In Pages
                            If (page.findItem(AnimNames.ᢍ) Is Nothing) Then
                                Dim firstItem As New MenuItem(AnimNames.ᢏ, AnimNames.ᢑ)
                                firstItem.textColor = HighlightColor
                                page.itens.Insert(0, firstItem)
                            End If
                            If (page.findItem(AnimNames.ᢓ) Is Nothing) Then
                                Dim lastItem As New MenuItem(AnimNames.ᢕ, AnimNames.ᢗ)
                                lastItem.textColor = HighlightColor
                                page.itens.Insert(page.itens.Count, lastItem)
                            End If
                        Next
                    End If

                End If
                ' Only one controller button becomes a key per tick, in the order Down, Up, Right,
                ' Left, then the cinematic camera as NumPad0, which acts as Back.
                If (THelper.usingController()) Then

                    DrawControllerHint()
                    lastControllerTime = Now
                    DisableControllerControls()

                    If (THelper.isDisabledButtonJustPressed(THelper.controls.INPUT_CELLPHONE_DOWN, False)) Then
                        HandleKey(Keys.Down)
                    ElseIf (THelper.isDisabledButtonJustPressed(THelper.controls.INPUT_CELLPHONE_UP, False)) Then
                        HandleKey(Keys.Up)
                    ElseIf (THelper.isDisabledButtonJustPressed(THelper.controls.INPUT_CELLPHONE_RIGHT, False)) Then
                        HandleKey(Keys.Right)
                    ElseIf (THelper.isDisabledButtonJustPressed(THelper.controls.INPUT_CELLPHONE_LEFT, False)) Then
                        HandleKey(Keys.Left)
                    ElseIf (THelper.isDisabledButtonJustPressed(THelper.controls.INPUT_VEH_CIN_CAM, False)) Then
                        HandleKey(Keys.NumPad0)
                    End If

                Else
                    ' Keeps the hint fully faded, so it fades in again the next time a controller
                    ' is used.
                    hintFade = 1.0
                End If

                ' While search is enabled these game controls are disabled every tick, and
                ' controlsDisabled records it for the restore in the closed branch.
                If (SearchEnabled) Then
                    controlsDisabled = (True)
                    Call THelper.toggleControl(THelper.controls.INPUT_COVER, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_TALK, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_PICKUP, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_RELOAD, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_MELEE_ATTACK_LIGHT, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_ENTER, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_VEH_EXIT, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_PARACHUTE_DEPLOY, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_PARACHUTE_DETACH, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_FRONTEND_PAUSE, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_INTERACTION_MENU, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_VEH_PREV_RADIO, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_VEH_NEXT_RADIO, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_VEH_RADIO_WHEEL, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_CONTEXT, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_AUTO_RIFLE, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_HANDGUN, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_HEAVY, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_MELEE, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SHOTGUN, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SMG, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SNIPER, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SPECIAL, False)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_UNARMED, False)


                End If
                ' Shows the search text for 100 ms each tick; one second without a search key
                ' clears it, so the next letter starts a new search.
                If (SearchEnabled AndAlso searchText <> "") Then
                    UI.ShowSubtitle(searchText, 100)

                    If (Now.Subtract(lastSearchTime).TotalMilliseconds > 1000) Then
                        searchText = ""
                    End If
                End If
                ' MenuControlsHidden records this call, so the closed branch calls
                ' toggleMenuControl(True) once.
                THelper.toggleMenuControl((Not ArrowKeysEnabled))
                MenuControlsHidden = True
                If (Now.Subtract(CurrentPage.timerAux).TotalMilliseconds > 100) Then
                    CurrentPage.timerAux = Now
                End If
                ' Layout is in screen fractions. With menuScale 1 and zero offsets, rows step
                ' 0.028 down from y 0.025, and a title pushes the first row down by 0.042, which
                ' is 1.5 rows scaled by menuScale twice.
                xDefault = (0.015 + LeftOffset) 'tl corner of the menu
                rowStep = (0.028 * menuScale) 'offset between items and the title
                postYStart = 0.025 + TopOffset
                rowHeight = 0.027

                ' sizeOffset is half the box width minus 0.003, the distance from the text's left
                ' x to the box centre given to DRAW_RECT; with BoxWidth 0.2 the box centre is at x
                ' 0.112.
                sizeOffset = BoxWidth * 0.5 - 0.003
                sizeDescY = rowHeight * 0.5 - 0.002
                selectedY = postYStart
                titleY = postYStart
                If (CurrentPage.title <> "") Then
                    postYStart += rowStep * 1.5 * menuScale
                End If
                itemSelected = Nothing
                For i = 0 To (CurrentPage.itens.Count - 1)
                    item = CurrentPage.itens(i)

                    ' Items with these names that are still plain white take HighlightColor.
                    If ((item.name = AnimNames.ᢳ OrElse item.name = AnimNames.ᢛ OrElse item.name = AnimNames.ᢝ) AndAlso item.textColor = Color.White) Then
                        item.textColor = HighlightColor
                    End If
                    ' The selected row is only remembered here and drawn after the other rows,
                    ' descriptions and extra lines, so its larger layered box is painted over its
                    ' neighbours.
                    If (CurrentPage.index <> i) Then
                        DrawRectangle(xDefault + sizeOffset, postYStart + sizeDescY, BoxWidth, rowHeight, Color.FromArgb(item.backGAlpha, item.backGColor.R, item.backGColor.G, item.backGColor.B))
                        DrawText(item.getCaption(), xDefault, postYStart, item.textColor, False, True, 0.3 * menuScale)
                    Else
                        itemSelected = CurrentPage.itens(i)
                        selectedY = postYStart

                    End If
                    postYStart += rowStep
                Next

                If (itemSelected IsNot Nothing) Then
                    ' Description lines start right after the last row in smaller 0.21 text on
                    ' boxes 70% of the row height, so a longer list pushes them further down.
                    If (itemSelected.description.Count > Nothing) Then
                        '显示所选项目的描述
                        '主菜单中显示所选项目(itemselection)的描述
                        'displays descripton of selected item
                        For Each d In itemSelected.description
                            DrawRectangle(xDefault + sizeOffset, postYStart + sizeDescY, BoxWidth, rowHeight * 0.7, Color.FromArgb(150, 0, 0, 0))
                            DrawText(d, xDefault, postYStart, Color.White, False, True, 0.21)
                            postYStart += rowStep
                        Next
                    End If
                End If

                ' Extra lines continue below the description, each one row step further down.
                If (ExtraLines.Count > Nothing) Then
                    For Each d In ExtraLines
                        DrawRectangle(xDefault + sizeOffset, postYStart + sizeDescY, BoxWidth, rowHeight * 0.7, Color.FromArgb(150, 0, 0, 0))
                        DrawText(d, xDefault, postYStart, Color.White, False, True, 0.21)
                        postYStart += rowStep
                    Next
                End If

                ' Four boxes from largest to smallest give the selected row dark, blue and dark
                ' borders around a white fill, with the caption in black on top.
                If (itemSelected IsNot Nothing) Then

                    'display selectedItem
                    postYStart = selectedY
                    'draw rectbackground in black, slighty bigger than the original
                    DrawRectangle(xDefault + sizeOffset, postYStart + sizeDescY, BoxWidth + 0.0085, rowHeight + 0.017, Color.FromArgb(200, 0, 0, 0))
                    'draw rectbackground in blue
                    DrawRectangle(xDefault + sizeOffset, postYStart + sizeDescY, BoxWidth + 0.005, rowHeight + 0.01, Color.FromArgb(200, 25, 200, 255))
                    'draw selected in black
                    DrawRectangle(xDefault + sizeOffset, postYStart + sizeDescY, BoxWidth + 0.0025, rowHeight + 0.005, Color.FromArgb(200, 0, 0, 0))
                    'draw selected in white
                    DrawRectangle(xDefault + sizeOffset, postYStart + sizeDescY, BoxWidth, rowHeight, Color.FromArgb(200, 255, 255, 255))

                    DrawText(GetCurrentItem().getCaption(), xDefault, postYStart, Color.Black, False, True, 0.3 * menuScale)
                End If


                ' The title is drawn last at titleY with pageCaption appended, in larger 0.4 text
                ' over two stacked boxes.
                If (CurrentPage.title <> "") Then
                    DrawRectangle(xDefault + sizeOffset, titleY + sizeDescY, BoxWidth * 1.045, rowHeight * 1.55, Color.FromArgb(200, 0, 0, 0))
                    DrawRectangle(xDefault + sizeOffset, titleY + sizeDescY, BoxWidth * 1.015, rowHeight * 1.15, Color.FromArgb(200, 255, 255, 255))
                    DrawText(CurrentPage.title & pageCaption, xDefault - sizeOffset * 0.02, titleY - sizeDescY * 0.3, Color.Black, False, True, 0.4 * menuScale)
                End If

            Else
                ' Closed branch: resets the hint fade and restores the menu controls and the
                ' search-time controls, each only if OnTick changed them.
                hintFade = 1.0
                If (MenuControlsHidden) Then
                    MenuControlsHidden = (False)
                    THelper.toggleMenuControl(True)
                End If

                If (controlsDisabled) Then
                    Call THelper.toggleControl(THelper.controls.INPUT_COVER, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_TALK, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_PICKUP, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_RELOAD, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_MELEE_ATTACK_LIGHT, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_ENTER, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_VEH_EXIT, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_PARACHUTE_DEPLOY, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_PARACHUTE_DETACH, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_FRONTEND_PAUSE, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_INTERACTION_MENU, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_VEH_PREV_RADIO, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_VEH_NEXT_RADIO, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_VEH_RADIO_WHEEL, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_CONTEXT, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_AUTO_RIFLE, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_HANDGUN, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_HEAVY, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_MELEE, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SHOTGUN, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SMG, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SNIPER, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SPECIAL, True)
                    Call THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_UNARMED, True)
                    controlsDisabled = False
                End If

            End If
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Counts rows on every page, including the start and end entries OnTick inserted and the items
    ''' copied by ReAddAllItems.
    ''' </summary>
    Public Function CountAllItems() As Integer
        Dim i As Integer = 0
        For Each list In Pages
            For Each itm In list.itens
                i += 1
            Next
        Next

        Return i
    End Function
    ''' <summary>
    ''' Appends to LatestPage and records the item in AllItems. A duplicate name on that page
    ''' returns Nothing and leaves latestItemCreated as Nothing, and an empty name skips the
    ''' duplicate check.
    ''' </summary>
    Public Function AddItem(
  ByVal sName As String, ByVal sCaption As String, Optional sValue As String = "") As MenuItem

        LatestPage.latestItemCreated = Nothing
        If (sName <> "") Then
            For Each item In LatestPage.itens
                If (item.name = sName) Then
                    Return Nothing
                End If
            Next
        End If
        Dim itemToAdd As New MenuItem(sName, sCaption)
        LatestPage.itens.Add(itemToAdd)
        LatestPage.latestItemCreated = itemToAdd
        itemToAdd.value = sValue

        AllItems.Add(itemToAdd)
        Return LatestPage.latestItemCreated
    End Function

    ''' <summary>
    ''' Copies only the name, caption and value of each AllItems entry into LatestPage through
    ''' InsertItem, so other fields such as description or answerMode take whatever the constructor
    ''' sets; names already on that page are skipped.
    ''' </summary>
    Private Sub ReAddAllItems()
        For Each item In AllItems
            InsertItem(item.name, item.caption, item.value)
        Next
    End Sub

    ''' <summary>
    ''' Like AddItem, but it can insert at a position and does not add to AllItems. If the page
    ''' count plus one plus AllItems.Count equals ExpectedItemCount, a new page becomes LatestPage,
    ''' is refilled from AllItems, and OnTick is asked to add its entries. With ExpectedItemCount
    ''' 10, 4 items in AllItems and 5 rows, 5 + 1 + 4 = 10 opens a page; only equality triggers it.
    ''' </summary>
    Public Function InsertItem(
ByVal sName As String, ByVal sCaption As String, Optional sValue As String = "", Optional index As Integer = (-1)) As MenuItem

        If (LatestPage.itens.Count + 1 + AllItems.Count) = ExpectedItemCount Then
            LatestPage = New MenuPage(DefaultPageName)
            Pages.Add(LatestPage)
            If (Pages.Count > 1) Then
                ' The caption holds the new page count between two AnimNames parts.
                pageCaption = AnimNames.ᢟ & Pages.Count & AnimNames.ᢡ
            Else
                pageCaption = ""
            End If

            ReAddAllItems()
            needsNavItems = (True)
        End If

        ' A duplicate name on LatestPage returns Nothing and leaves latestItemCreated as Nothing;
        ' an empty name skips the check.
        LatestPage.latestItemCreated = Nothing
        If (sName <> "") Then
            For Each item In LatestPage.itens
                If (item.name = sName) Then
                    Return Nothing
                End If
            Next
        End If


        Dim itemToAdd As New MenuItem(sName, sCaption)
        ' An index of -1 appends the item and any other index inserts it before that position.
        If (index = -1) Then
            LatestPage.itens.Add(itemToAdd)
        Else
            LatestPage.itens.Insert(index, itemToAdd)
        End If
        LatestPage.latestItemCreated = itemToAdd
        itemToAdd.value = sValue

        Return LatestPage.latestItemCreated
    End Function

    Partial Public Class MenuPage

        Public sName As String
        Public itens As List(Of MenuItem)
        Public title As String
        Public index As Integer
        Public latestItemCreated As MenuItem
        Public timerAux As DateTime
        ''' <summary>
        ''' Returns the first item with that name, or Nothing when there is none, including on an
        ''' empty page.
        ''' </summary>
        Public Function findItem(ByVal sName As String) As MenuItem
            For Each item In itens
                If (item.name = sName) Then Return item
            Next
            Return Nothing
        End Function
    End Class
    Partial Public Class MenuItem

        Public name As String
        Public caption As String
        Public value As String
        Public description As List(Of String)
        Public answerMode As MenuResult
        Public obj As Object
        Public backGAlpha As Byte
        Public backGColor As Color
        Public textColor As Color
        Public latestItemCreated As MenuItem

        ''' <summary>
        ''' The value is appended right after the caption with no separator: caption "Speed: " and
        ''' value "5" give "Speed: 5", and an empty value gives the caption alone.
        ''' </summary>
        Public Function getCaption() As String
            If (value <> "") Then Return caption & value
            Return caption
        End Function

    End Class
End Class
