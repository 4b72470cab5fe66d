Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>
''' Covers the three weapons: the 105mm and its cameras, the pooled 40mm grenades and the 20mm
''' bursts.
''' </summary>
Public Class WeaponTests
    ''' <summary>Fires the 105mm and ticks until the rocket leaves; returns where it will hit the ground.</summary>
    Private Function Fire105mm(script As AC130) As Vector3
        Host.Press(script, Keys.LButton)
        Ticks(script, 14)
        Assert.NotNull(Obj("cj_rpg_rocket").AttachedTo)
        Host.Tick(script)
        Dim rocket = Obj("cj_rpg_rocket")
        Assert.Null(rocket.AttachedTo)
        Return GroundHit(rocket.Position, rocket.Velocity)
    End Function

    <Fact>
    Sub The105mmRocketExplodesOnTheGroundAndThrowsWhatIsNearThenGoesBackUnderThePlane()
        Dim script = Load()
        CallIn(script)
        Dim hit = Fire105mm(script)
        ' Firing the 105mm raises the wanted level to 2.
        Assert.Equal(2, Host.Player.WantedLevel)
        ' A car 10 east, a ped 8 south and a train 15 west of the impact point.
        Dim car = Host.Spawn("car", hit + New Vector3(10, 0, 0.7)), ped = Host.Spawn("ped", hit + New Vector3(0, -8, 1))
        Dim train = Host.Spawn("train", hit + New Vector3(-15, 0, 1))
        Ticks(script, 30)

        Assert.Equal(3, Logged("native: trigger_PTFX(""exp_ship_destroy"""))
        ' Three rocket explosions are counted, leaving out any at the train's position.
        Assert.Equal(3, Logged("explosion: Rocket at ") - Logged("explosion: Rocket at " & train.Position.ToString()))
        Assert.Equal(-1, DirectCast(car, Vehicle).PetrolTankHealth)
        Assert.True(car.Velocity.Length > 0)
        Assert.True(ped.Velocity.Length > 0)
        ' The spawned train entity is deleted, and an object whose model is named train is then
        ' found moving.
        Assert.True(train.Deleted)
        Assert.True(Obj("train").Velocity.Length > 0)
        Dim rocket = Obj("cj_rpg_rocket"), plane = Obj("cj_plane_1")
        Assert.Same(plane, rocket.AttachedTo)
        ' After the blast the rocket hangs hidden 10 below the plane on -Y, ready for the next
        ' shot.
        Assert.Equal(New Vector3(0, -10, 0), rocket.AttachOffset)
        Assert.False(rocket.Visible)
    End Sub

    <Fact>
    Sub The105mmPushesOnlyVehiclesWithin30AtTheBlastsLevelAndRuinsTanksOnlyWithin20()
        Dim script = Load()
        CallIn(script)
        Dim hit = Fire105mm(script)
        ' A car 25 away is pushed but keeps its tank at 1000, being beyond 20. A car 10 above the
        ' ground and 5 away is not touched at all, being off the blast's level.
        Dim near = DirectCast(Host.Spawn("car", hit + New Vector3(0, 25, 0.7)), Vehicle)
        Dim above = DirectCast(Host.Spawn("car", hit + New Vector3(0, 5, 10)), Vehicle)
        Ticks(script, 30)

        Assert.True(near.Velocity.Length > 0)
        Assert.Equal(1000, near.PetrolTankHealth)
        Assert.Equal(Vector3.Zero, above.Velocity)
        Assert.Equal(1000, above.PetrolTankHealth)
    End Sub

    <Fact>
    Sub TheCameraKeyCyclesTheOnBoardAndGroundCamerasOfThe105mm()
        Dim script = Load()
        CallIn(script)
        ' C picks the on-board camera. One tick after the rocket is freed, the camera sits where
        ' the rocket was.
        Host.Press(script, Keys.C)
        Assert.Contains("message: 105mm Camera on board", Host.Log)
        Fire105mm(script)
        Dim onBoard = Obj("cj_rpg_rocket").Position
        Host.Tick(script)
        Assert.Equal(onBoard, Game.CurrentCamera.Position)
        Host.Press(script, Keys.RButton)
        Ticks(script, 30)
        ' Thirty ticks after a right-button press, the reticle drawn is the 105mm's texture#3.
        Assert.Equal(1, Drawn("sprite texture#3 at 969.2"))

        ' A second C picks the ground camera: a new camera between Z 30 and 40, pointed at the
        ' rocket. It lasts past 120 ticks and gives way to the gunship camera by 140.
        Host.Press(script, Keys.C)
        Assert.Contains("message: 105mm Ground camera", Host.Log)
        Dim gunship = Game.CurrentCamera
        Fire105mm(script)
        Dim rocket = Obj("cj_rpg_rocket").Position
        Host.Tick(script)
        Dim camera = Game.CurrentCamera
        Assert.NotSame(gunship, camera)
        Assert.InRange(camera.Position.Z, 30, 40)
        Dim toRocket = rocket - camera.Position
        Assert.InRange((toRocket / toRocket.Length).DistanceTo(camera.Direction), 0, 0.01)
        Ticks(script, 120)
        Assert.NotSame(gunship, Game.CurrentCamera)
        Ticks(script, 20)
        Assert.Same(gunship, Game.CurrentCamera)
        ' A third C returns to the normal camera.
        Host.Press(script, Keys.C)
        Assert.Contains("message: 105mm Normal camera", Host.Log)
    End Sub

    <Fact>
    Sub The40mmLaunchesAPooledGrenadeEvery50ThatExplodesOnTheGroundAndSavesNearTanks()
        Dim script = Load()
        Game.CurrentEpisode = GameEpisode.Expansion
        CallIn(script)
        Host.Press(script, Keys.D2)
        Host.Tick(script)
        Dim camera = Game.CurrentCamera.Position, aim = Game.CurrentCamera.Direction
        ' Holding the button for 11 ticks launches three grenades, counted by their collision
        ' recordings.
        Host.Hold(script, Keys.LButton)
        Host.Tick(script)
        Dim grenade = Host.Entities.OfType(Of GTA.Object)().Single(Function(o) o.Model.Name = "w_grenade" AndAlso o.AttachedTo Is Nothing)
        ' The car stands 2 east of the aim point with its tank set to 300. After the blasts its
        ' tank is back at 1000, and the explodes-on-high-damage native is called for it.
        Dim car = DirectCast(Host.Spawn("car", GroundHit(camera, aim) + New Vector3(2, 0, 0.7)), Vehicle)
        car.PetrolTankHealth = 300
        Ticks(script, 10)
        Host.Release(script, Keys.LButton)
        Assert.Equal(3, Host.Log.Where(Function(l) l.StartsWith("native: SET_OBJECT_RECORDS_COLLISIONS(") AndAlso l.EndsWith(", 1)")).Count())
        Ticks(script, 30)

        Assert.Equal(3, Logged("native: trigger_PTFX(""exp_grenade"""))
        Assert.Equal(3, Logged("explosion: Rocket at "))
        Assert.True(Logged("native: SET_VEHICLE_EXPLODES_ON_HIGH_EXPLOSION_DAMAGE(" & car.ToString()) > 0)
        Assert.Equal(1000, car.PetrolTankHealth)
        ' A grenade that has gone off is attached again and hidden, back in the pool.
        Assert.NotNull(grenade.AttachedTo)
        Assert.False(grenade.Visible)

        ' Deleting a pooled grenade logs no error, and there are 10 grenades again after two
        ' ticks.
        grenade.Delete()
        Ticks(script, 2)
        Assert.Equal(0, Logged("error: "))
        Assert.Equal(10, Host.Entities.OfType(Of GTA.Object)().Count(Function(o) o.Model.Name = "w_grenade"))
    End Sub

    <Fact>
    Sub The20mmFiresThreeBulletsEvery20ScaresNearPedsOnceAndBreaksADoorOfTheVehicleWhereTheyEnd()
        Dim script = Load()
        CallIn(script)
        Host.Press(script, Keys.D3)
        Host.Tick(script)
        Dim camera = Game.CurrentCamera
        ' The near ped is 3 from the aim point and the far one 30. The car is 300 along the camera
        ' ray, where the bullets end.
        Dim near = Host.Spawn("ped", GroundHit(camera.Position, camera.Direction) + New Vector3(3, 0, 1))
        Dim far = Host.Spawn("ped", GroundHit(camera.Position, camera.Direction) + New Vector3(30, 0, 1))
        Dim car = Host.Spawn("car", camera.Position + camera.Direction * 300)
        Host.Hold(script, Keys.LButton)
        ' The first tick fires a burst of three, draws texture#7, pushes the car downward and
        ' breaks one of its doors.
        Host.Tick(script)
        Assert.Equal(3, Logged("native: FIRE_SINGLE_BULLET("))
        Assert.Equal(1, Drawn("sprite texture#7 "))
        Assert.True(car.Velocity.Z < 0)
        Assert.Equal(1, Logged("native: break_car_door(" & car.ToString()))

        Ticks(script, 20)
        Host.Release(script, Keys.LButton)
        ' 21 held ticks give 7 bursts of three. The near ped is told to flee only once, and the
        ' far ped never.
        Assert.Equal(7 * 3, Logged("native: FIRE_SINGLE_BULLET("))
        Assert.Equal(1, Logged("task: " & near.ToString() & " flees"))
        Assert.Equal(0, Logged("task: " & far.ToString() & " flees"))
    End Sub
End Class
