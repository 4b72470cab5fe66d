Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>
''' Covers the DeadEye mode, which F8 calls in. Each test starts from a fresh Load, places entities
''' on the flat ground that the host imitates, and reads the results from the host's log and frame.
''' </summary>
Public Class DeadEyeTests
    ''' <summary>A car 30 ahead; DeadEye called and the aim held on it.</summary>
    Private Function AimAtACar(script As AC130) As Entity
        ' The car stands 30 ahead of the player on +Y. Holding the right button for two ticks has
        ' the aim land on it, so callers can press a weapon key right away.
        Dim car = Host.Spawn("car", New Vector3(0, 30, 1.2F))
        CallIn(script, Keys.F8)
        Host.Hold(script, Keys.RButton)
        Ticks(script, 2)
        Return car
    End Function

    <Fact>
    Sub DeadEyeCirclesTheVisiblePlaneAimsFromTheHeadLocksTheTargetAndDivesA105mmOnIt()
        Dim script = Load()
        Dim car = DirectCast(Host.Spawn("car", New Vector3(0, 30, 1.2F)), Vehicle)
        CallIn(script, Keys.F8)
        ' The heading is read right after the call, so the ten-tick check below measures only the
        ' circling: +4 over 10 ticks is 0.4 degrees a tick.
        Dim plane = Obj("cj_plane_1"), heading = plane.Heading
        Assert.True(plane.Visible)
        ' In DeadEye the plane shows at about (0, 20, 251), so it is visible in front of the
        ' player, not 200 behind as in the normal call.
        Assert.InRange(plane.Position.DistanceTo(New Vector3(0, 20, 251)), 0, 2)
        Assert.True(Host.Player.Character.Visible)
        Assert.True(Host.Player.CanControlCharacter)
        Ticks(script, 10)
        Assert.Equal(heading + 4, plane.Heading, 3)

        Host.Hold(script, Keys.RButton)
        Host.Tick(script)
        Dim camera = Game.CurrentCamera
        ' While aiming, the camera sits at the head bone moved 0.5 along +Y, and the player stays
        ' visible and in control.
        Assert.Equal(Host.Player.Character.GetBonePosition(Bone.Head) + New Vector3(0, 0.5, 0), camera.Position)
        ' Logged counts the whole log since Load, so this is eight checkpoint draws over the two
        ' ticks since the call.
        Assert.Equal(8, Logged("native: DRAW_CHECKPOINT("))
        Host.Hold(script, Keys.MButton)
        ' With the middle button held, a mouse move of -10 in Y zooms in to an FOV of 10. See
        ' GunshipTests for the moves in the other direction.
        Host.MouseMovement = New Drawing.PointF(0, -10)
        Host.Tick(script)
        Host.Release(script, Keys.MButton)
        Assert.Equal(10, camera.FOV)

        Host.Press(script, Keys.D1)
        ' No tick is needed: pressing D1 moves the plane to (0, -5, 251) straight away, within
        ' 0.01, to start the 105mm dive.
        Assert.InRange(plane.Position.DistanceTo(New Vector3(0, -5, 251)), 0, 0.01)
        Ticks(script, 40)
        ' After 40 ticks the dive has reached the locked car, and its tank health of -1 is the
        ' same mark the 105mm leaves in WeaponTests.
        Assert.Equal(-1, car.PetrolTankHealth)

        ' F8 again leaves DeadEye, and the default camera is back once the right button is
        ' released and a tick passes.
        CallIn(script, Keys.F8)
        Host.Release(script, Keys.RButton)
        Host.Tick(script)
        Assert.Same(Game.DefaultCamera, Game.CurrentCamera)
    End Sub

    <Fact>
    Sub DeadEyeSendsTenGrenadesFrom100AboveAndTwentyBurstsFrom50AboveTheTarget()
        Dim script = Load()
        Dim car = AimAtACar(script)
        Host.Press(script, Keys.D2)
        Host.Tick(script)
        ' Single needs exactly one grenade off its attachment. The other nine of the ten pooled
        ' grenades that Load makes are still attached.
        Dim grenade = Host.Entities.OfType(Of GTA.Object)().Single(Function(o) o.Model.Name = "w_grenade" AndAlso o.AttachedTo Is Nothing)
        ' The first grenade starts within 10 of the point 100 above the locked car.
        Assert.InRange(grenade.Position.DistanceTo(car.Position + Vector3.WorldUp * 100), 0, 10)
        Ticks(script, 60)
        ' Ten collision recordings switched on ("..., 1)") over 60 ticks are the ten grenades.
        Assert.Equal(10, Host.Log.Where(Function(l) l.StartsWith("native: SET_OBJECT_RECORDS_COLLISIONS(") AndAlso l.EndsWith(", 1)")).Count())

        Host.Press(script, Keys.D3)
        Ticks(script, 60)
        ' Twenty bursts of three bullets each. The third argument of the last bullet is its start
        ' Z, which must be 50 above the car.
        Assert.Equal(20 * 3, Logged("native: FIRE_SINGLE_BULLET("))
        Assert.Equal(car.Position.Z + 50, Args("FIRE_SINGLE_BULLET")(2), 3)

        ' A second script, whose locked car is deleted after the first burst tick. A new car at
        ' the same spot is not taken up: no bullet follows in 25 ticks, while checkpoints keep
        ' being drawn.
        Dim lost = Load()
        Dim target = AimAtACar(lost)
        Host.Press(lost, Keys.D3)
        Host.Tick(lost)
        target.Delete()
        Host.Tick(lost)
        Host.Spawn("car", target.Position)
        Dim fired = Logged("native: FIRE_SINGLE_BULLET("), marked = Logged("native: DRAW_CHECKPOINT")
        Ticks(lost, 25)
        Assert.Equal(fired, Logged("native: FIRE_SINGLE_BULLET("))
        Assert.True(Logged("native: DRAW_CHECKPOINT") > marked)
    End Sub

    <Fact>
    Sub TheLockPrefersAVehicleThenALivePedThenTheGroundThenADeadPed()
        ' Near stands at Y 15 and Far at Y 30. Expected is the Y of the last checkpoint (its
        ' second argument). A car at 15 beats a live ped at 30. A dead ped at 15 loses to a live
        ' ped at 30. A dead ped alone still gives 15.
        For Each setup In {New With {.Near = "car", .NearDead = False, .Far = "ped", .Expected = 15},
                          New With {.Near = "ped", .NearDead = True, .Far = "ped", .Expected = 30},
                          New With {.Near = "ped", .NearDead = True, .Far = "", .Expected = 15}}
            Dim script = Load()
            Host.Spawn(setup.Near, New Vector3(0, 15, 1.2F)).Health = If(setup.NearDead, 0, 100)
            If setup.Far <> "" Then Host.Spawn(setup.Far, New Vector3(0, 30, 1.2F))
            CallIn(script, Keys.F8)
            Host.Hold(script, Keys.RButton)
            Ticks(script, 2)
            Assert.Equal(setup.Expected, Args("DRAW_CHECKPOINT")(1), 0)
        Next

        ' With no entity at all, a mouse Y of 1 a tick for 20 ticks gives no alpha checkpoint yet.
        ' On the next tick one is drawn whose third argument, Z, is 0, the flat ground's height.
        Dim ground = Load()
        CallIn(ground, Keys.F8)
        Host.MouseMovement = New Drawing.PointF(0, 1)
        Host.Hold(ground, Keys.RButton)
        Ticks(ground, 20)
        Assert.Equal(0, Logged("native: DRAW_CHECKPOINT_WITH_ALPHA("))
        Host.Tick(ground)
        Assert.Equal(0, Args("DRAW_CHECKPOINT_WITH_ALPHA")(2))
    End Sub
End Class
