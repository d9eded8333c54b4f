Imports System.Windows.Forms
Imports Xunit

Public Class ItemMenuTests
    <Fact>
    Public Sub KeysMoveSelectAndGoBackToTheParent()
        ' A host on its own temp folder exists before any menu is built.
        Dim host As New ScriptHost.Host(IO.Path.Combine(IO.Path.GetTempPath(), "menu-" & Guid.NewGuid().ToString("N")))
        Dim main As New ItemMenu("Main", False)
        main.InsertItem("first", "First", "", -1)
        main.InsertItem("options", "Options", "", -1)
        Dim options As New ItemMenu("Options", False)
        options.InsertItem("sound", "Sound", "True", -1)
        ' ParentMenu is what lets Back in the options menu reopen main.
        options.ParentMenu = main

        main.OpenMenu()
        ' NumPad2 moves the selection down and reports navigate.
        Assert.Equal(ItemMenu.MenuResult.navigate, main.HandleKey(Keys.NumPad2))
        Assert.Equal("options", main.GetCurrentItem().name)
        ' At the last item, NumPad2 stays on "options" and does not wrap to the top.
        main.HandleKey(Keys.NumPad2)
        Assert.Equal("options", main.GetCurrentItem().name)
        main.HandleKey(Keys.NumPad8)
        Assert.Equal("first", main.GetCurrentItem().name)
        main.HandleKey(Keys.NumPad2)
        ' NumPad5 reports selectItem. Acting on the selection is left to the caller.
        Assert.Equal(ItemMenu.MenuResult.selectItem, main.HandleKey(Keys.NumPad5))

        ' SaveIndex is called before the child opens, so main reopens on "options" instead of the
        ' first item.
        main.SaveIndex()
        options.OpenMenu()
        ' The caption is the name followed directly by the value: "Sound" and "True" give
        ' "SoundTrue".
        Assert.Equal("SoundTrue", options.GetCurrentItem().getCaption())
        options.HandleKey(Keys.Back)
        Assert.False(options.IsOpen)
        Assert.True(main.IsOpen)
        Assert.Equal("options", main.GetCurrentItem().name)
        ' The parent drops the key that brought it back.
        Assert.Equal(ItemMenu.MenuResult.none, main.HandleKey(Keys.NumPad8))
    End Sub

    <Fact>
    Public Sub InsertItemAppendsOrInsertsAtTheIndexGivenWhateverIsSelected()
        ' The second constructor argument is False here, so there is no search and letters are not
        ' taken.
        Dim menu As New ItemMenu("Main", False)
        menu.InsertItem("a", "A", "", -1)
        menu.InsertItem("b", "B", "", -1)
        menu.OpenMenu()
        ' The selection moves to "b", but appending with -1 still adds after the last item.
        menu.HandleKey(Keys.NumPad2)
        menu.InsertItem("c", "C", "", -1)
        ' Index 0 puts "z" before all existing items.
        menu.InsertItem("z", "Z", "", 0)
        Assert.Equal({"z", "a", "b", "c"}, menu.CurrentPage.itens.Select(Function(i) i.name))
    End Sub

    <Fact>
    Public Sub SearchTakesLettersWhileTheNumpadStillNavigates()
        ' True turns search on, so letter keys pick items while the numpad still moves the
        ' selection.
        Dim menu As New ItemMenu("Search", True)
        For Each caption In {"First", "Bob", "Options"}
            menu.InsertItem(caption.ToLower(), caption, "", -1)
        Next
        menu.OpenMenu()
        menu.HandleKey(Keys.NumPad2)
        Assert.Equal("bob", menu.GetCurrentItem().name)
        ' Typing O jumps to "Options", the one caption here that starts with that letter.
        menu.HandleKey(Keys.O)
        Assert.Equal("options", menu.GetCurrentItem().name)
    End Sub
End Class
