Partial Public Class SuitLibrary

    Public Sub New()
        Suits = New List(Of Suit)
    End Sub

    ' Kept when a suit is put on, so that RemoveSuit restores the player's own model.
    Public Shared Sub KeepPlayerModel()
        ' Reads the current character's model, so it must run before the suit model is applied;
        ' calling it again while a suit is worn would keep the suit's model instead.
        playerModel = GTA.Game.Player.Character.Model
    End Sub

    Partial Public Class Suit

        Public Sub New(ByVal sModelName As String, ByVal sDescription As String, ByVal iIndex As Integer)
            _modelName = sModelName
            ' An empty model name leaves modelBase unset, so a suit without a model can still be
            ' listed.
            If sModelName <> "" Then modelBase = New GTA.Model(sModelName)
            Description = sDescription
            Index = iIndex
            ClipsetName = ""
            FilePath = ""
            ComponentVariations = New List(Of TComponentVariation)
            Parts = New List(Of TSuitPart)
        End Sub

        Partial Public Class TComponentVariation
            ''' <summary>
            ''' Stores the three values as given, with no range checks.
            ''' </summary>
            Public Sub New(ByVal iComponent As Integer, ByVal iVariation As Integer, ByVal iTextureIndex As Integer)
                component = iComponent
                variation = iVariation
                textureIndex = iTextureIndex
            End Sub
        End Class

    End Class

End Class
