Partial Public Class ItemMenu

    ''' <summary>
    ''' Every field gets a default before ResetMenu runs: empty search text even when search is off,
    ''' box width 0.2, scale and hint fade 1, a gold highlight, and empty page, item and extra-line
    ''' lists.
    ''' </summary>
    Public Sub New(ByVal sTitle As String, ByVal bSearchEnabled As Boolean)
        DefaultPageName = sTitle
        SearchEnabled = bSearchEnabled
        searchText = ""
        BoxWidth = 0.2
        menuScale = 1.0
        hintFade = 1.0
        HighlightColor = System.Drawing.Color.Gold
        Pages = New List(Of MenuPage)
        AllItems = New List(Of MenuItem)
        ExtraLines = New List(Of String)
        ResetMenu()
    End Sub

    Partial Public Class MenuPage
        ''' <summary>
        ''' A page's title starts equal to its name, with an empty itens list.
        ''' </summary>
        Public Sub New(ByVal sPageName As String)
            sName = sPageName
            title = sPageName
            itens = New List(Of MenuItem)
        End Sub
    End Class

    Partial Public Class MenuItem
        ''' <summary>
        ''' An item starts with an empty value and description, answering selectItem, with white
        ''' text on a black background at alpha 150.
        ''' </summary>
        Public Sub New(ByVal sItemName As String, ByVal sItemCaption As String)
            name = sItemName
            caption = sItemCaption
            value = ""
            description = New List(Of String)
            answerMode = MenuResult.selectItem
            backGAlpha = 150
            backGColor = System.Drawing.Color.Black
            textColor = System.Drawing.Color.White
        End Sub
    End Class

End Class
