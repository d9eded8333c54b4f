Imports GTA
Imports GTA.Math

Partial Public Class AnimationScript
    Inherits Script

#Region "Gameplay"
    ' The first AI fights beside the player and the second against it; each side keeps to its own
    ' group, which IsOtherPursuerOn reads by its flag. The third attacks whatever is nearest.
    Private Sub ApplyFirstAction(ByVal suit As SuitLibrary.Suit)
        Dim ai As ActionItem = SpawnActionItem(suit)
        ai.GuardedPed = Game.Player.Character
        ai.Controller.IsStunned = True
        allyControllers.Add(ai.Controller)
    End Sub

    Private Sub ApplySecondAction(ByVal suit As SuitLibrary.Suit)
        Dim ai As ActionItem = SpawnActionItem(suit)
        ai.HuntedPed = Game.Player.Character
        ai.Controller.IsSprinting = True
        enemyControllers.Add(ai.Controller)
    End Sub

    Private Sub ApplyThirdAction(ByVal suit As SuitLibrary.Suit)
        Dim ai As ActionItem = SpawnActionItem(suit)
        ai.Controller.IsCovering = True
        independentControllers.Add(ai.Controller)
    End Sub

    Private Function SpawnActionItem(ByVal suit As SuitLibrary.Suit) As ActionItem
        Dim model As Model = suit.LoadModel()
        Dim ped As Ped = World.CreatePed(model, Game.Player.Character.Position + Game.Player.Character.ForwardVector * 10)
        ' The suit's ped is its wearer's (RemoveSuit reads it), so it is lent to the new ped only for its clothes.
        Dim wearer As Ped = suit.ped
        suit.ped = ped
        suit.ApplyComponents()
        suit.ped = wearer
        suit.ApplyMovementClipset(ped)
        Dim controller As New PedController(ped, False)
        controller.Initialize()
        Dim ai As New ActionItem(controller)
        pendingActions.Add(ai)
        Return ai
    End Function

    Private Sub UpdateActions()
        ' The items first: one revives its ped or cleans up after it before the groups drop the dead.
        For Each ai As ActionItem In New List(Of ActionItem)(pendingActions)
            ai.UpdateBehaviour()
        Next
        For Each list As List(Of PedController) In New List(Of PedController)() {allyControllers, enemyControllers, independentControllers}
            For Each controller As PedController In New List(Of PedController)(list)
                If controller Is playerController Then Continue For
                If THelper.Exists(controller.Ped) AndAlso controller.Ped.IsAlive Then controller.UpdateBehaviour() Else list.Remove(controller)
            Next
        Next
    End Sub

    ' activeMode is shared: the controller follows the last chosen power, and the HUD shows it.
    Private Sub UpdateAbility()
        playerController.AttackKind = activeMode
        THelper.HUD_selectedPower = CInt(activeMode)
    End Sub

    Private Sub DrawPowerHud()
        ItemMenu.DrawText(AnimNames.PowerPrefix & GetPowerLabel(), 0.132, 0.92)
    End Sub
#End Region

End Class
