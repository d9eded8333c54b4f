Imports GTA
Imports GTA.Math

Partial Public Class AnimationScript
    Inherits Script

#Region "Gameplay"
    Private Sub ApplyFirstAction(ByVal suit As SuitLibrary.Suit)
        loadedMods.Add(SpawnActionItem(suit).Controller)
    End Sub

    Private Sub ApplySecondAction(ByVal suit As SuitLibrary.Suit)
        modsToRemove.Add(SpawnActionItem(suit).Controller)
    End Sub

    Private Sub ApplyThirdAction(ByVal suit As SuitLibrary.Suit)
        tabMenus.Add(SpawnActionItem(suit).Controller)
    End Sub

    Private Function SpawnActionItem(ByVal suit As SuitLibrary.Suit) As ActionItem
        Dim model As Model = suit.LoadModel()
        Dim ped As Ped = World.CreatePed(model, Game.Player.Character.Position + Game.Player.Character.ForwardVector * 10)
        suit.ped = ped
        suit.ApplyComponents()
        suit.ApplyMovementClipset(ped)
        Dim controller As New PedController(ped, False)
        controller.Initialize()
        Dim ai As New ActionItem(controller)
        pendingActions.Add(ai)
        Return ai
    End Function

    Private Sub UpdateActions()
        For Each list As List(Of PedController) In New List(Of PedController)() {loadedMods, modsToRemove, tabMenus}
            For Each controller As PedController In New List(Of PedController)(list)
                If controller Is currentTab Then Continue For
                If THelper.Exists(controller.Ped) AndAlso controller.Ped.IsAlive Then controller.UpdateBehaviour() Else list.Remove(controller)
            Next
        Next
        For Each ai As ActionItem In New List(Of ActionItem)(pendingActions)
            ai.UpdateBehaviour()
        Next
    End Sub

    Private Sub UpdateAbility()
    End Sub

    Private Sub DrawPowerHud()
        ItemMenu.DrawText(AnimNames.PowerPrefix & GetPowerLabel(), 0.132, 0.92)
    End Sub
#End Region

End Class
