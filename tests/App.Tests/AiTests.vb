Imports GTA.Math
Imports ScriptHost
Imports Xunit

''' <summary>AI super-peds made by the settings-file action requests: first beside the player, second against it, third at whatever is nearest.</summary>
Public Class AiTests
    Private Const Suit As String = "scripts/App/suits/stone.ini"

    Private Shared Function Suited(Optional wear As Boolean = True) As Game
        Dim g As New Game(Sub(x)
                              x.SetIni(Suit, AnimNames.ᥛᙆ, AnimNames.ᥳᙆ, "mp_m_freemode_01")
                              x.SetIni(Suit, AnimNames.ᥡᙆ, AnimNames.ᥟᙆ, "Stone")
                          End Sub)
        g.Unlock()
        If wear Then g.WearSuit()
        Return g
    End Function

    ''' <summary>The settings-file requests of those actions (first, second, third); their AIs once the next poll has made them.</summary>
    Private Shared Function Request(g As Game, ParamArray actions() As String) As List(Of Object)
        For Each a In actions
            g.SetIni("scripts/settings.ini", "File", "Action_" & a, g.Path(Suit).ToLower())
            g.SetIni("scripts/settings.ini", "Request", "Action_" & a, "1")
        Next
        g.Seen(2000, Function() Items().Count = actions.Length)
        Return Items()
    End Function

    Private Shared Function Items() As List(Of Object)
        Return DirectCast(Field(Nothing, "pendingActions"), IEnumerable).Cast(Of Object)().ToList()
    End Function

    Private Shared Function Ped(ai As Object) As GTA.Ped
        Return DirectCast(Field(Field(ai, "Controller"), "Ped"), GTA.Ped)
    End Function

    Private Shared Function PedOf(g As Game, ai As Object) As EntityState
        Return g.Host.Find(Ped(ai).Handle)
    End Function

    Private Shared Function InGroup(ai As Object, group As String) As Boolean
        Return DirectCast(Field(Nothing, group), IList).Contains(Field(ai, "Controller"))
    End Function

    ''' <summary>An AI made at once (the request's Apply*Action on the running script), without a tick.</summary>
    Private Shared Function Make(g As Game, action As String) As Object
        Dim script = g.Host.Scripts(0)
        Invoke(script, "Apply" & action & "Action", Invoke(Field(script, "modRegistry"), "FindByFileName", g.Path(Suit).ToLower()))
        Return Items().Last()
    End Function

    ''' <summary>Sets the target of the AI's controller (or of the player's, given the controller).</summary>
    Private Shared Sub Aim(ai As Object, target As GTA.Entity)
        Dim c = If(ai.GetType().Name = "ActionItem", Field(ai, "Controller"), ai)
        c.GetType().GetField("Target").SetValue(c, target)
    End Sub

    Private Shared Function HandleOf(entity As Object) As Integer
        Return If(entity Is Nothing, 0, DirectCast(entity, GTA.Entity).Handle)
    End Function

    Private Shared Function FindFor(ai As Object, victim As GTA.Entity) As Integer
        Return HandleOf(Invoke(ai, "FindTargetFor", New GTA.Ped(victim.Handle)))
    End Function

    <Fact>
    Public Sub SecondActionEnemyChasesAndHurtsThePlayer()
        Using g = Suited()
            Dim ai = Request(g, "second").Single()
            Dim enemy = PedOf(g, ai)
            Assert.Equal(New GTA.Model("mp_m_freemode_01").Hash, enemy.Model)
            ' Ground spikes may push the player off before the enemy closes in, so each is seen within the whole fight.
            Dim aimed = False, near = False
            Assert.True(g.Seen(30000, Function()
                                           aimed = aimed OrElse HandleOf(Field(Field(ai, "Controller"), "Target")) = Host.PlayerHandle
                                           near = near OrElse enemy.Position.DistanceTo(g.Host.Player.Position) < 6
                                           Return aimed AndAlso near AndAlso g.Host.Player.Health < 200
                                       End Function))
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub ThirdActionHurtsTheNearestPed()
        Using g = Suited()
            ' The player looks away: an AI under its aim would strike back at it.
            g.Run("aim 0 -10 1", "spawn ped 0 14 1")
            Dim victim = g.Host.Entities.Last()
            Dim ai = Request(g, "third").Single()
            Assert.True(g.Seen(3000, Function() HandleOf(Field(ai, "CurrentTarget")) = victim.Handle))
            Assert.True(g.Seen(30000, Function() victim.Health < 200))
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub ThirdActionWithNobodyAliveHeadsForItsCoverPoint()
        Using g = Suited(False)
            ' The player is dead and nobody else is near: the AI has no living target.
            g.Host.Player.Health = 0
            Dim ai = Request(g, "third").Single()
            Dim cover = Function() DirectCast(Field(ai, "CoverPoint"), GTA.Math.Vector3)
            Assert.True(g.Seen(3000, Function() cover() <> GTA.Math.Vector3.Zero))
            Dim start = PedOf(g, ai).Position.DistanceTo2D(cover())
            g.Run("wait 3000")
            Assert.True(PedOf(g, ai).Position.DistanceTo2D(cover()) < start - 5)
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub FirstAndSecondActionsFightTillOneDiesAndIsCleanedUp()
        Using g = Suited()
            ' A player the enemy cannot kill, so the ally goes on defending it, and a weakened enemy.
            g.Host.Player.MaxHealth = 100000 : g.Host.Player.Health = 100000
            Dim ais = Request(g, "first", "second")
            PedOf(g, ais(1)).Health = 30
            Dim dead = Function(ai As Object) PedOf(g, ai).Health <= 0
            Assert.True(g.Seen(30000, Function() ais.Any(dead)))
            g.Run("ticks 2")
            For Each ai In ais
                Assert.Equal(Not dead(ai), Items().Contains(ai) AndAlso InGroup(ai, If(ai Is ais(0), "allyControllers", "enemyControllers")))
            Next
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub TargetRulesDefendTheVictimAndSpareTeammates()
        Using g = Suited()
            g.Run("aim 0 -10 1", "spawn ped 3 3 1")
            Dim x = g.Host.Entities.Last()
            Dim player = New GTA.Ped(Host.PlayerHandle)
            Dim ally = Make(g, "First"), mate = Make(g, "First"), enemy = Make(g, "Second"), wild = Make(g, "Third")
            Assert.True(InGroup(ally, "allyControllers") AndAlso InGroup(enemy, "enemyControllers") AndAlso InGroup(wild, "independentControllers"))
            THelper.reloadEntitiesAround(player, 100, True, False, 0, -1)
            ' An independent AI at the victim comes first; the player's own aim makes only an enemy strike back.
            Aim(wild, player)
            Assert.Equal(Ped(wild).Handle, FindFor(ally, player))
            Aim(wild, Nothing)
            Dim tab = Field(g.Host.Scripts(0), "playerController")
            Aim(tab, Ped(ally))
            Assert.Equal(0, FindFor(ally, Ped(ally)))
            Aim(tab, Ped(enemy))
            Assert.Equal(Host.PlayerHandle, FindFor(enemy, Ped(enemy)))
            Aim(tab, Nothing)
            ' Then whoever hurt the victim, once, but never a teammate.
            g.Host.Player.LastDamager = x.Handle
            Assert.Equal(x.Handle, FindFor(ally, player))
            Assert.Equal(0, g.Host.Player.LastDamager)
            g.Host.Player.LastDamager = Ped(mate).Handle
            Assert.Equal(0, FindFor(ally, player))
            ' Last, a ped a teammate already pursues.
            Aim(mate, New GTA.Ped(x.Handle))
            Assert.Equal(x.Handle, FindFor(ally, Ped(ally)))
        End Using
    End Sub

    <Fact>
    Public Sub AttackBagYieldsEachAttackAsOftenAsAddedWithItsReachAndIsRefilledOnceEmpty()
        Using g = Suited()
            ' Out of every attack's reach, so the pass fills the bag and draws without attacking.
            g.Run("spawn ped 0 80 1")
            Dim victim = New GTA.Ped(g.Host.Entities.Last().Handle)
            Dim ai = Make(g, "Second")
            GetType(AnimationScript).GetField("stateCounter", Any).SetValue(Nothing, 0S)
            Invoke(ai, "UpdateAttack", victim)
            Dim bag = DirectCast(Field(ai, "AttackOptions"), IList)
            Dim drawn As New List(Of String) From {Field(ai, "CurrentAttack").ToString()}
            Dim reach As New Dictionary(Of String, Double) From {{"melee", 15}, {"shootSpikes", 45}, {"shootSpikesTarget", 25}, {"groundSpikes", 50}, {"grabNThrow", 15}, {"eatHead", 1}}
            While bag.Count > 0
                Dim front = bag(0).ToString()
                Invoke(ai, "ChooseNextAttack")
                Assert.Equal(front, Field(ai, "CurrentAttack").ToString())
                Assert.Equal(reach(front), CDbl(Field(ai, "Distance")))
                drawn.Add(front)
            End While
            Dim last = drawn.Last()
            drawn.Sort()
            Assert.Equal({"eatHead", "grabNThrow", "groundSpikes", "melee", "melee", "melee", "shootSpikes", "shootSpikesTarget"}, drawn)
            ' Out of range (100 or more) the empty bag is left alone and the attack kept.
            ai.GetType().GetField("TargetDistance", Any).SetValue(ai, 100.0)
            Invoke(ai, "ChooseNextAttack")
            Assert.Equal(last, Field(ai, "CurrentAttack").ToString())
            ' In range, an attack whose last phase ends on the empty bag is kept; the next pass refills the bag and draws from it.
            ai.GetType().GetField("TargetDistance", Any).SetValue(ai, 0.0)
            ai.GetType().GetField("Phase", Any).SetValue(ai, Field(ai, "PhaseLimit"))
            Invoke(ai, "AdvanceAttack")
            Assert.Equal(last, Field(ai, "CurrentAttack").ToString())
            Invoke(ai, "UpdateAttack", victim)
            Assert.Equal(7, bag.Count)
        End Using
    End Sub

    <Fact>
    Public Sub MeleeOnAVehicleTargetHitsItWithoutTakingItForAnEnemy()
        Using g = Suited(False)
            ' A car within melee reach of the AI (10 ahead of the player) is the target, and melee the attack.
            Dim ai = Make(g, "Third")
            g.Run("spawn vehicle 0 14 0 adder")
            Dim car = New GTA.Vehicle(g.Host.Entities.Last().Handle)
            GetType(AnimationScript).GetField("stateCounter", Any).SetValue(Nothing, 0S)
            Invoke(ai, "UpdateAttack", car)
            Dim current = ai.GetType().GetField("CurrentAttack", Any)
            current.SetValue(ai, [Enum].Parse(current.FieldType, "melee"))
            ai.GetType().GetField("LastHit", Any).SetValue(ai, Now)
            ai.GetType().GetField("Distance", Any).SetValue(ai, 15.0)
            Invoke(ai, "UpdateAttack", car)
            Assert.Null(Field(ai, "Enemy"))
            Assert.Equal(car.Handle, HandleOf(Field(Field(ai, "Controller"), "Target")))
        End Using
    End Sub

    <Fact>
    Public Sub EachSuperPedLooksForTheNearestTargetAroundItselfNeverItself()
        Using g = Suited(False)
            Dim one = Make(g, "Third"), two = Make(g, "Third")
            PedOf(g, one).Position = New Vector3(50, 50, 1)
            PedOf(g, two).Position = New Vector3(52, 50, 1)
            Dim nearest = Function(ai As Object) HandleOf(Invoke(ai, "FindNearestTarget", GTA.GameplayCamera.Position, 200.0, True, False))
            ' The second asks within a second of the first.
            Assert.Equal(Ped(two).Handle, nearest(one))
            Assert.Equal(Ped(one).Handle, nearest(two))
        End Using
    End Sub

    <Fact>
    Public Sub MeleeLetsGoOfItsEnemyAfterThreeHitsOverOnePhaseAttacks()
        Using g = Suited(False)
            ' Out of reach while the bag is filled, then within melee reach (10 ahead of the AI).
            Dim ai = Make(g, "Third")
            g.Run("spawn ped 0 80 1")
            Dim victim = New GTA.Ped(g.Host.Entities.Last().Handle)
            GetType(AnimationScript).GetField("stateCounter", Any).SetValue(Nothing, 0S)
            Invoke(ai, "UpdateAttack", victim)
            victim.Position = New Vector3(0, 14, 1)
            Dim current = ai.GetType().GetField("CurrentAttack", Any)
            For hit = 1 To 3
                Assert.Equal(If(hit = 1, 0, victim.Handle), HandleOf(Field(ai, "Enemy")))
                current.SetValue(ai, [Enum].Parse(current.FieldType, "melee"))
                ai.GetType().GetField("PhaseLimit", Any).SetValue(ai, CByte(1))
                ai.GetType().GetField("Phase", Any).SetValue(ai, CByte(0))
                ai.GetType().GetField("LastHit", Any).SetValue(ai, Now)
                ai.GetType().GetField("Distance", Any).SetValue(ai, 15.0)
                Invoke(ai, "UpdateAttack", victim)
            Next
            Assert.Null(Field(ai, "Enemy"))
        End Using
    End Sub

    <Fact>
    Public Sub SuperPedBelowZeroIsRevivedInItsGroupAndADeadOneIsDropped()
        Using g = Suited()
            Dim ai = Make(g, "Second")
            Dim ped = PedOf(g, ai)
            ped.MaxHealth = 1000 : ped.Health = 800
            g.Run("ticks 2")
            ped.Health = -10
            g.Run("ticks 2")
            Assert.True(ped.Health > 500)
            Assert.True(InGroup(ai, "enemyControllers") AndAlso Items().Contains(ai))
            ped.Health = 0
            g.Run("ticks 2")
            Assert.False(InGroup(ai, "enemyControllers") OrElse Items().Contains(ai))
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub
End Class
