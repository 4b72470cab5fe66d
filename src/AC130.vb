' Runs a gunship game mode from inside the game. general_tick fires every 10 ms and drives all
' state. Keyboard and gamepad presses both go through fakeKeyDown, and the PerFrameDrawing handler
' draws the HUD. toggleONOff starts or ends a session: in normal mode the player is hidden and
' made proof while camAC130 rides an invisible plane, and in bDeadEye mode (hkActivate2) the
' player stays on foot and shots land on whatever targetedObj locks into DETarget. fire105mm,
' fire40mm and Fire20mm run on every session tick while the plane exists, so each counts down its
' own cooldown or flight as well as firing when asked. The rocket, the plane and a pool of grenade
' shells are made by loadAux, which general_tick runs once after a short delay, and they are
' reattached to the plane rather than deleted after each shot; most timers fall by intervalFix, so
' their length follows the frame rate.
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Media
Imports System.Collections.Generic
Imports GTA
Imports GamePad = Microsoft.Xna.Framework.Input.GamePad
Imports GamePadState = Microsoft.Xna.Framework.Input.GamePadState
Imports Buttons = Microsoft.Xna.Framework.Input.Buttons


''' <summary>
''' All state lives in instance fields shared by the Tick, KeyDown and PerFrameDrawing handlers; the
''' nested classes hold per-entity data for night vision lights, the lock, pooled shells and train
''' snapshots.
''' </summary>
Public Class AC130
    Inherits Script

#Region "functions to define and draw the objects"
    ''' <summary>
    ''' Retries creation at pos until Exists reports the object, waiting timewait ms between
    ''' attempts; because o is ByRef, the caller's field ends up holding the object. There is no
    ''' attempt limit, so the call returns only once creation succeeds, and an o that already exists
    ''' is left as it is.
    ''' </summary>
    Private Function createObject(ByRef o As GTA.Object, sModel As String, pos As Vector3, timewait As Short) As Boolean
        While Not Exists(o)
            o = GTA.World.CreateObject(sModel, pos)
            Wait(timewait)
        End While
    End Function

    ''' <summary>
    ''' Runs once, from general_tick when loadDelay runs out. It builds the three cameras, writes
    ''' any missing settings, reads them back into the hotkey and option fields, loads the HUD
    ''' textures, and creates the rocket, plane and shell pool that toggleONOff and the fire
    ''' routines expect. Settings are written and saved before they are read, so a fresh settings
    ''' file ends up holding every default.
    ''' </summary>
    Private Sub loadAux()
        GTA.Game.Console.Print("AC130 Script Mod by Sample Author v" + sVersion)
        GTA.Game.Console.Print("Sprites, sounds and idea by Sample Artist")

        camAC130 = New Camera
        camRocket = New Camera
        camDEAim = New Camera

        ' Each camera starts with the game camera's FOV; camAC130's FOV is later replaced by
        ' camFOV or camDEAimFOV input.
        If Exists(camAC130) Then camAC130.FOV = GTA.Game.CurrentCamera.FOV
        If Exists(camRocket) Then camRocket.FOV = GTA.Game.CurrentCamera.FOV
        If Exists(camDEAim) Then camDEAim.FOV = GTA.Game.CurrentCamera.FOV
        ' Session state starts cleared, so the first toggleONOff call takes the activation branch.
        bInAC130 = False
        NightVisionMode = 0
        findTargetTime = 0
        DETarget = New targetFound
        camHeight = 0
        camHeightAux = 0

        ' GetValueKey returns the passed default when the entry is missing, and -1 is no normal
        ' hotkey. A match means the entry is absent, so a default is written without overwriting
        ' user values.
        If Settings.GetValueKey("bCrosshair", "General", -1) = -1 Then Settings.SetValue("bCrosshair", "General", 1)
        If Settings.GetValueKey("maxDistFindTargets", "General", -1) = -1 Then Settings.SetValue("maxDistFindTargets", "General", 200)

        If Settings.GetValueKey("hkActivate1", "HotKeys", -1) = -1 Then Settings.SetValue("hkActivate1", "HotKeys", Keys.F7)
        If Settings.GetValueKey("hkActivate2", "HotKeys", -1) = -1 Then Settings.SetValue("hkActivate2", "HotKeys", Keys.F8)
        If Settings.GetValueKey("hkShoot", "HotKeys", -1) = -1 Then Settings.SetValue("hkShoot", "HotKeys", Keys.LButton)
        If Settings.GetValueKey("hkChangeGun", "HotKeys", -1) = -1 Then Settings.SetValue("hkChangeGun", "HotKeys", Keys.RButton)
        If Settings.GetValueKey("hkNightvision", "HotKeys", -1) = -1 Then Settings.SetValue("hkNightvision", "HotKeys", Keys.N)
        If Settings.GetValueKey("hkCameraMode", "HotKeys", -1) = -1 Then Settings.SetValue("hkCameraMode", "HotKeys", Keys.C)
        If Settings.GetValueKey("hkSwTo105mm", "HotKeys", -1) = -1 Then Settings.SetValue("hkSwTo105mm", "HotKeys", Keys.D1)
        If Settings.GetValueKey("hkSwTo40mm", "HotKeys", -1) = -1 Then Settings.SetValue("hkSwTo40mm", "HotKeys", Keys.D2)
        If Settings.GetValueKey("hkSwTo20mm", "HotKeys", -1) = -1 Then Settings.SetValue("hkSwTo20mm", "HotKeys", Keys.D3)
        If Settings.GetValueKey("hkSpeedUp", "HotKeys", -1) = -1 Then Settings.SetValue("hkSpeedUp", "HotKeys", Keys.W)
        If Settings.GetValueKey("hkSpeedDown", "HotKeys", -1) = -1 Then Settings.SetValue("hkSpeedDown", "HotKeys", Keys.S)
        ' The string-valued entries use an empty string as the missing marker instead of -1, and
        ' are stored as "0"/"1" text or numbers written as text.
        If Settings.GetValueString("bForceThermalVision", "general", "") = "" Then Settings.SetValue("bForceThermalVision", "general", "0")
        If Settings.GetValueString("bUseCustomResolution", "general", "") = "" Then Settings.SetValue("bUseCustomResolution", "general", "0")
        ' Custom width and height default to the current game resolution, so turning on
        ' bUseCustomResolution without editing them changes nothing.
        If Settings.GetValueString("custom_width", "general", "") = "" Then Settings.SetValue("custom_width", "general", GTA.Game.Resolution.Width)
        If Settings.GetValueString("custom_height", "general", "") = "" Then Settings.SetValue("custom_height", "general", GTA.Game.Resolution.Height)

        ' Short.Parse throws on text that is not a whole number within Short range, and nothing in
        ' loadAux catches it at this point.
        myHeight = Short.Parse(Settings.GetValueString("custom_height", "general", GTA.Game.Resolution.Height.ToString))
        myWidth = Short.Parse(Settings.GetValueString("custom_width", "general", GTA.Game.Resolution.Width.ToString))
        bUseCustomResolution = Settings.GetValueString("bUseCustomResolution", "general", "") = "1"

        ' With bUseCustomResolution off, the stored size is parsed but then replaced by the real
        ' resolution.
        If Not bUseCustomResolution Then
            myHeight = GTA.Game.Resolution.Height
            myWidth = GTA.Game.Resolution.Width
        End If

        ' HUD coordinates throughout are written for a 1664 by 1012 layout, and these coefficients
        ' map them onto the actual size. At 1920 by 1080, width_coef is 1920/1664 ≈ 1.154 and
        ' height_coef is 1080/1012 ≈ 1.067, so a point at x 840, y 525 lands near 969, 560.
        width_coef = myWidth / 1664
        height_coef = myHeight / 1012

        bForceThermalVision = Settings.GetValueString("bForceThermalVision", "general", "") = "1"

        ' Saving here persists the defaults written above before any value is read back.
        Settings.Save()

        ' True when bNoiseFX is absent or stored as 1, since that is also the fallback.
        bNoiseFX = (Settings.GetValueKey("bNoiseFX", "General", 1) = 1)
        bCrosshair = (Settings.GetValueKey("bCrosshair", "General", 1) = 1)
        ' maxDistFindTargets bounds the ground search in targetedObj, measured from the player.
        maxDistFindTargets = Settings.GetValueKey("maxDistFindTargets", "General", 200)

        ' These fallbacks match the defaults written above, so they only matter if a written value
        ' did not take.
        hkActivate1 = Settings.GetValueKey("hkActivate1", "HotKeys", Keys.F7)
        hkActivate2 = Settings.GetValueKey("hkActivate2", "HotKeys", Keys.F8)
        hkShoot = Settings.GetValueKey("hkShoot", "HotKeys", Keys.LButton)
        hkChangeGun = Settings.GetValueKey("hkChangeGun", "HotKeys", Keys.RButton)
        hkNightvision = Settings.GetValueKey("hkNightvision", "HotKeys", Keys.N)
        hkCameraMode = Settings.GetValueKey("hkCameraMode", "HotKeys", Keys.C)
        hkSwTo105mm = Settings.GetValueKey("hkSwTo105mm", "HotKeys", Keys.D1)
        hkSwTo40mm = Settings.GetValueKey("hkSwTo40mm", "HotKeys", Keys.D2)
        hkSwTo20mm = Settings.GetValueKey("hkSwTo20mm", "HotKeys", Keys.D3)
        hkSpeedUp = Settings.GetValueKey("hkSpeedUp", "HotKeys", Keys.W)
        hkSpeedDown = Settings.GetValueKey("hkSpeedDown", "HotKeys", Keys.S)

        ' All eight textures load inside one Try with an empty Catch: the first file that cannot
        ' be read stops the rest, leaving it and every texture after it unset, with no message.
        Try
            texCr20 = New GTA.Texture(System.IO.File.ReadAllBytes(".\Scripts\AC130Files\cr20mm.png"))
            texCr40 = New GTA.Texture(System.IO.File.ReadAllBytes(".\Scripts\AC130Files\cr40mm.png"))
            texCr105 = New GTA.Texture(System.IO.File.ReadAllBytes(".\Scripts\AC130Files\cr105mm.png"))
            tex20 = New GTA.Texture(System.IO.File.ReadAllBytes(".\Scripts\AC130Files\20.png"))
            tex40 = New GTA.Texture(System.IO.File.ReadAllBytes(".\Scripts\AC130Files\40.png"))
            tex105 = New GTA.Texture(System.IO.File.ReadAllBytes(".\Scripts\AC130Files\105.png"))
            tex20mmTrace = New GTA.Texture(System.IO.File.ReadAllBytes(".\Scripts\AC130Files\20mmTrace.png"))
            texDEAim = New GTA.Texture(System.IO.File.ReadAllBytes(".\Scripts\AC130Files\DeadEyeAim.png"))
        Catch
        End Try

        'creating objects and vars
        Try
            Dim createBullet As dot40mm, bullet As dot40mm, i As Short
            ' The rocket, plane and HUD helper object are made at the world origin; toggleONOff
            ' moves the first two, and camAimHUDObj only serves drawTargetedHUD as an orientation
            ' frame.
            createObject(Rocket, "cj_rpg_rocket", Vector3.Zero, 10)
            createObject(plane, "cj_plane_1", Vector3.Zero, 10)
            createObject(camAimHUDObj, "cj_dart_1", Vector3.Zero, 10)

            ' Hidden and without collision until toggleONOff turns collision on at activation.
            If Exists(Rocket) Then
                Rocket.Visible = False
                GTA.Native.Function.Call("SET_OBJECT_COLLISION", Rocket, False)
            End If

            If Exists(plane) Then
                plane.Visible = False
                GTA.Native.Function.Call("SET_OBJECT_COLLISION", plane, False)
            End If

            'if the list is populated after deleting the objects...
            For Each bullet In dot40mmList
                If Exists(bullet.bullet) Then bullet.bullet.Delete()
            Next

            dot40mmList.Clear()

            ' The pool holds ten grenade objects, one per 40mm shell that can be in flight at
            ' once; the dot40mm constructor spawns each 30 units above vecOriginalPos and attaches
            ' it to the plane. Here, unlike in toggleONOff, an entry whose object failed to spawn
            ' is left out of the list.
            For i = 1 To 10
                createBullet = New dot40mm(vecOriginalPos + Vector3.WorldUp * 30, plane)
                Wait(10)

                If Exists(createBullet.bullet) Then
                    GTA.Native.Function.Call("SET_OBJECT_COLLISION", createBullet.bullet, False)
                    dot40mmList.Add(createBullet)
                End If
            Next

        Catch
        End Try
    End Sub


#End Region

#Region "NV vars and structures"

    ''' <summary>
    ''' NVFoundPed and NVFoundVeh hold the latest world scan; NVPedList and NVVehList hold one
    ''' tracked entry per highlighted ped or vehicle, and each entry owns its green lights.
    ''' </summary>
    Dim NVFoundPed As Ped()
    Dim NVPedList As New List(Of NVPed)
    'another list will keep track of the ped and their lights

    Dim NVFoundVeh As Vehicle()
    Dim NVVehList As New List(Of NVVeh)

    ''' <summary>
    ''' Countdown to the next full rescan in NVTick; at or below zero, the next call rescans.
    ''' </summary>
    Dim timeWaitRefreshNV As Double = 0
#End Region

#Region "NV vars and auxiliary functions"
    ''' <summary>
    ''' Keeps green lights on peds and vehicles while night vision is on in normal mode. When
    ''' timeWaitRefreshNV runs out it drops stale entries, scans the world, adds an entry for each
    ''' new live ped or vehicle and removes entries left without a target; otherwise it only counts
    ''' down. Every call, refresh or not, moves each entry's lights to follow its target.
    ''' </summary>
    Private Sub NVTick()
        If timeWaitRefreshNV <= 0 Then
            ' intervalFix is 10 at 30 FPS, so 300 gives a rescan about every 30 ticks at that rate
            ' and about every 60 ticks at 60 FPS.
            timeWaitRefreshNV = 300
            'delete peds and vehicles from list if they don't exists and remove the light
            For Each pedItem In NVPedList
                ' AndAlso binds tighter than OrElse. An entry is dropped when its ped is gone, or
                ' when a death fade was started (removeTime not -666) and has run out. A ped entry
                ' is only hidden here, so that a new ped can reuse its lights; the rest are deleted
                ' below.
                If Not Exists(pedItem.p) OrElse pedItem.removeTime <> -666 AndAlso pedItem.removeTime <= 0 Then pedItem.hide()
            Next

            ' Unlike ped entries, a stale vehicle entry has its lights released here; the entry is
            ' replaced or removed further down.
            For Each veh In NVVehList
                If Not Exists(veh.v) OrElse veh.removeTime <> -666 AndAlso veh.removeTime <= 0 Then veh.delete()
            Next

            Dim createPed As NVPed, createVeh As NVVeh, foundCreate As Boolean = False, foundTracked As Boolean = False

            'Add object if it's not in, put the light with another object, just find the ped. 
            'Do the same for the vehicles

            NVFoundPed = GTA.World.GetAllPeds()

            ' The player and dead peds are not added; a ped that dies after being added is faded
            ' out by NVPed.update instead.
            For Each p In NVFoundPed
                If Exists(p) AndAlso p <> Player.Character AndAlso p.Health > 0 Then
                    Try
                        foundTracked = False
                        foundCreate = False

                        ' Linear search for an entry that already holds this ped, so each ped gets
                        ' at most one entry.
                        For Each pedItem In NVPedList
                            If pedItem.p = p Then foundTracked = True : Exit For
                        Next

                        ' An entry whose ped is gone, such as one hidden above, is recycled, so
                        ' its two Light objects are reused instead of new ones being made.
                        If Not foundTracked Then
                            For Each pedItem In NVPedList
                                If Not Exists(pedItem.p) Then
                                    createPed = pedItem
                                    foundCreate = True
                                    Exit For
                                End If
                            Next

                            If Not foundCreate Then
                                createPed = New NVPed
                                createPed.p = p
                                NVPedList.Add(createPed)
                            Else
                                ' reset restores the intensity that a death fade multiplied down
                                ' and clears the fade; calling update at once places the lights
                                ' before the next tick.
                                createPed.reset()
                                createPed.removeTime = -666
                                createPed.p = p
                                createPed.update(Game.CurrentCamera)
                            End If
                        End If

                    Catch
                    End Try
                End If
            Next

            ' Walking backwards keeps indices valid while RemoveAt shifts later items. Any entry
            ' still without a ped after the reuse pass is released and dropped here.
            For i As Short = NVPedList.Count - 1 To 0 Step -1
                If Not Exists(NVPedList(i).p) Then
                    NVPedList(i).delete()
                    NVPedList.RemoveAt(i)
                End If
            Next

            NVFoundVeh = GTA.World.GetAllVehicles()

            For Each v In NVFoundVeh
                ' A new vehicle takes the place of an entry whose vehicle no longer exists, as a
                ' new entry with lights for its own dimensions, since that entry's were deleted above.
                If Exists(v) AndAlso v.Health > 0 AndAlso v <> Player.Character.CurrentVehicle Then 'Do not add your own vehicle
                    Try
                        foundTracked = False
                        For Each vehItem In NVVehList
                            If vehItem.v = v Then foundTracked = True : Exit For
                        Next

                        If Not foundTracked Then
                            foundCreate = False

                            For Each vehItem In NVVehList
                                If Not Exists(vehItem.v) Then
                                    createVeh = vehItem
                                    foundCreate = True
                                    Exit For
                                End If
                            Next

                            If Not foundCreate Then
                                createVeh = New NVVeh
                                createVeh.v = v
                                NVVehList.Add(createVeh)
                            Else
                                NVVehList(NVVehList.IndexOf(createVeh)) = New NVVeh With {.v = v}
                            End If
                        End If
                    Catch
                    End Try
                End If
            Next

            ' The same backwards cleanup for vehicles; entries replaced in the loop above already
            ' hold a live vehicle and stay.
            For i As Short = NVVehList.Count - 1 To 0 Step -1
                If Not Exists(NVVehList(i).v) Then
                    NVVehList(i).delete()
                    NVVehList.RemoveAt(i)
                End If
            Next
        Else
            ' Between refreshes only the countdown moves.
            timeWaitRefreshNV -= intervalFix()
        End If

        ' Updates run every call, so lights follow moving peds and vehicles between rescans too.
        For Each pedItem In NVPedList
            pedItem.update(Game.CurrentCamera)
        Next

        For Each veh In NVVehList
            veh.update(Game.CurrentCamera)
        Next
    End Sub

    ''' <summary>
    ''' Releases every light and empties both lists. It runs when night vision changes, when a
    ''' session ends or is Reset, and before a 105mm blast deletes a train, so no entry is left
    ''' pointing at a removed entity.
    ''' </summary>
    Private Sub ClearNVLists()
        For i As Short = NVPedList.Count - 1 To 0 Step -1
            NVPedList(i).delete()
            NVPedList.RemoveAt(i)
        Next

        For i As Short = NVVehList.Count - 1 To 0 Step -1
            NVVehList(i).delete()
            NVVehList.RemoveAt(i)
        Next
    End Sub

    ''' <summary>
    ''' Tracks one ped with two green lights, one above its centre and, only while the ped is on
    ''' foot, one below it, both pulled 0.5 toward the camera. removeTime is -666 while the ped
    ''' lives; when its health reaches zero it becomes 7000 and counts down, dimming the lights
    ''' until they switch off and the entry lets go of the ped.
    ''' </summary>
    Private Class NVPed
        Public p As Ped = Nothing

        Private l As New GTA.Light(Color.Green, 1, 1000)
        Private l2 As New GTA.Light(Color.Green, 1, 1000)
        Public removeTime As Double = -666

        ''' <summary>
        ''' Prepares a recycled entry for a new ped: intensity back to 1000 and no fade pending.
        ''' </summary>
        Public Sub reset()
            p = Nothing
            l.Intensity = 1000
            l2.Intensity = 1000
            removeTime = -666
        End Sub

        Public Sub update(ByVal cam As GTA.Camera)
            Try
                If p IsNot Nothing Then
                    If l IsNot Nothing Then
                        ' The multiply compounds from tick to tick. On the tick a death is seen,
                        ' removeTime goes from 7000 to 6990 at 30 FPS; the next tick multiplies
                        ' intensity by 6990/7000 ≈ 0.9986, and later factors shrink as removeTime
                        ' falls, so the dimming speeds up toward the end.
                        If removeTime > 0 Then l.Intensity *= removeTime / 7000 'Reduce light intensity
                        l.Position = p.Position - cam.Direction * 0.5F + Vector3.WorldUp * 0.3F
                        l.Enabled = True
                    End If
                    If l2 IsNot Nothing AndAlso p.CurrentVehicle Is Nothing Then
                        If removeTime > 0 Then l2.Intensity *= (removeTime / 7000) 'Reduce light intensity
                        l2.Position = p.Position - cam.Direction * 0.5F + Vector3.WorldDown * 0.5F
                        l2.Enabled = True
                    End If

                    ' -666 marks that no fade has started, so the fade is armed once per ped.
                    If p.Health <= 0 AndAlso Me.removeTime = -666 Then Me.removeTime = 7000

                    If removeTime > 0 Then
                        removeTime -= intervalFix()
                        ' Clearing p makes NVTick treat the entry as stale at its next refresh, so
                        ' it can be recycled.
                        If removeTime <= 0 Then
                            p = Nothing
                            If l IsNot Nothing Then l.Enabled = False
                            If l2 IsNot Nothing Then l2.Enabled = False
                        End If
                    End If
                End If
            Catch
                ' Any failure while reading the ped switches the lights off and releases the ped,
                ' the same end as a finished fade.
                p = Nothing
                If l IsNot Nothing Then l.Enabled = False
                If l2 IsNot Nothing Then l2.Enabled = False
            End Try
        End Sub

        ''' <summary>
        ''' hide keeps the Light objects so the entry can be recycled; delete disables them and
        ''' drops the references.
        ''' </summary>
        Public Sub hide()
            p = Nothing
            If l IsNot Nothing Then l.Enabled = False
            If l2 IsNot Nothing Then l2.Enabled = False
        End Sub

        Public Sub delete()
            p = Nothing
            If l IsNot Nothing Then l.Disable() : l = Nothing
            If l2 IsNot Nothing Then l2.Disable() : l2 = Nothing
        End Sub
    End Class


    ''' <summary>
    ''' Tracks one vehicle with a row of green lights along its length at roof height. The lights
    ''' are built on the first update while the vehicle is on screen, sized from its model
    ''' dimensions, and are repositioned on every update after that. removeTime works as in NVPed
    ''' and starts a 7000 fade when the vehicle's health reaches zero.
    ''' </summary>
    Private Class NVVeh
        Public v As Vehicle = Nothing
        Private lights As New List(Of GTA.Light)
        Private vehZ As Double = 0
        Private vehX As Double = 0
        Private vehY As Double = 0
        Private space As Double
        Private half As Double
        Public removeTime As Double = -666

        Public Sub update(cam As GTA.Camera)
            Try
                If v IsNot Nothing AndAlso v.isOnScreen Then
                    ' A vehZ of 0 marks an entry whose lights are not built yet.
                    If vehZ = 0 Then
                        Dim [dim] As Vector3 = v.Model.GetDimensions
                        vehZ = [dim].Z
                        vehX = [dim].X
                        vehY = [dim].Y
                        If v.Model.isHelicopter Then vehX /= 4
                        ' One light per unit of model X size, capped at six because the loop exits
                        ' once the count passes five. A model 2.1 wide gives the loop 0 To 2 and
                        ' three lights; a helicopter's width is quartered first, so it gets fewer.
                        For i As Short = 0 To vehX
                            lights.Add(New GTA.Light(Color.Green, vehZ * 1.7, 1000))
                            If lights.Count > 5 Then Exit For 'Because of max number of lights
                        Next

                        ' Narrow models get one extra light; a model whose width rounds to 0 gets
                        ' one light from the loop and ends with two.
                        If lights.Count < 3 Then
                            lights.Add(New GTA.Light(Color.Green, vehZ * 1.7, 1000))
                        End If

                        ' space spreads the lights over the model length plus 2, and half centres
                        ' the row. For a model 5 long with four lights, space = (5 + 2) / 4 × 0.9
                        ' = 1.575 and half = 2, so the lights sit 3.15, 1.575, 0 and −1.575 units
                        ' behind the centre. Helicopters use a fixed half of 5 and spacing 0.7.
                        space = (vehY + 2) / lights.Count * 0.9
                        half = lights.Count / 2

                        If v.Model.isHelicopter Then
                            half = 5
                            space = 0.7
                        End If
                    End If

                    For i As Short = 0 To lights.Count - 1
                        If lights(i) IsNot Nothing Then
                            If removeTime > 0 Then lights(i).Intensity *= (removeTime / 7000) 'Reduce light intensity
                            ' GetOffsetPosition places each light in the vehicle's own frame, so
                            ' the row turns with the vehicle; vehZ is then added straight up in
                            ' world space.
                            lights(i).Position = v.GetOffsetPosition(Vector3.RelativeBack * (half - i) * space) + Vector3.WorldUp * vehZ
                            lights(i).Enabled = True
                        End If
                    Next

                    If v.Health <= 0 AndAlso Me.removeTime = -666 Then Me.removeTime = 7000

                    ' Same fade and release as in NVPed.
                    If removeTime > 0 Then
                        removeTime -= intervalFix()
                        If removeTime <= 0 Then
                            v = Nothing
                            For Each l In lights
                                If l IsNot Nothing Then l.Enabled = False
                            Next
                        End If
                    End If
                End If
            Catch
                v = Nothing
                For Each l In lights
                    If l IsNot Nothing Then l.Enabled = False
                Next
            End Try
        End Sub

        Public Sub hide()
            v = Nothing
            For Each l In lights
                If l IsNot Nothing Then l.Enabled = False
            Next
        End Sub

        ''' <summary>
        ''' Disables every light; NVTick and ClearNVLists remove or replace the entry afterwards.
        ''' </summary>
        Public Sub delete()
            v = Nothing
            For Each l In lights
                If l IsNot Nothing Then l.Disable() : l = Nothing
            Next
        End Sub
    End Class
#End Region

    Dim bInAC130 As Boolean
    ''' <summary>
    ''' Whether the player was already wanted when the session began, so leaving clears the wanted
    ''' level only if the shooting caused it.
    ''' </summary>
    Dim bWasWanted As Boolean = False
    Dim camAC130 As Camera
    Dim camRocket As Camera
    Dim camDEAim As Camera
    ''' <summary>
    ''' 0 is off, 1 adds a green tint and 2 applies the "death" timecycle modifier with a grey tint;
    ''' both 1 and 2 light peds and vehicles through NVTick.
    ''' </summary>
    Dim NightVisionMode As Short = 0

    ''' <summary>
    ''' Set when a timecycle modifier was applied, so general_tick clears it once after the session
    ''' ends.
    ''' </summary>
    Dim bResetTimeCycle As Boolean = False

    Dim Rocket As GTA.Object
    Dim rocketInitialPos As Vector3
    Dim plane As GTA.Object
    Dim planeHeading As Double = 0
    ''' <summary>
    ''' Advances by a fixed 10 per tick and wraps past 3000, so checks on timeScript Mod 100 = 0 run
    ''' once every ten ticks.
    ''' </summary>
    Dim timeScript As Short = 0
    ''' <summary>
    ''' Cooldown after the player dies or is arrested in a session; while it is above 1, toggleONOff
    ''' refuses to start.
    ''' </summary>
    Dim timeWaitResetDeathArrest As Double = 0
    ''' <summary>
    ''' Flight time left for the 105mm rocket, reduced by 10 per tick, so 2000 allows 200 ticks
    ''' before it bursts on its own.
    ''' </summary>
    Dim RocketExpTimeout As Short = 0
    ''' <summary>
    ''' Time the rocket stays on the plane after firing, reduced by 10 per tick, so 150 is 15 ticks.
    ''' </summary>
    Dim RocketDelay As Short = 150
    Dim vecOriginalPos As Vector3
    Dim rocketEffect As Integer = 0
    Dim rocketRotation As Vector3

    ''' <summary>
    ''' While set, the HUD overlays after the crosshair are not drawn; fire105mm raises it for
    ''' camera modes 1 and 2.
    ''' </summary>
    Dim bCancelLights As Boolean = False
    ''' <summary>
    ''' Time, reduced by 10 per tick, that the camMode 2 ground camera keeps following the rocket
    ''' after firing.
    ''' </summary>
    Dim camDelay As Short = 0
    Dim noiseEffectCounter As Short = 0
    Dim timeShoot20mm As Short = 0
    Dim timeShoot40mm As Short = 0
    Dim bDraw20mmTrace As Boolean = False
    ''' <summary>
    ''' Fixed pool of grenade objects reused as 40mm shells; dot40mmBullet indexes the next one to
    ''' fire.
    ''' </summary>
    Dim dot40mmList As New List(Of dot40mm)
    ''' <summary>
    ''' 0 keeps the main camera, 1 rides with the rocket, 2 watches it from a point near the aimed
    ''' ground.
    ''' </summary>
    Dim camMode As Short = 0
    ''' <summary>
    ''' 0 is 105mm, 1 is 40mm, 2 is 20mm, matching hkSwTo105mm, hkSwTo40mm and hkSwTo20mm.
    ''' </summary>
    Dim currWeapon As Short = 0
    ''' <summary>
    ''' View direction of camAC130 in normal mode; X and Y follow the turns, and Z, held between -4
    ''' and 0, sets how steeply it looks down.
    ''' </summary>
    Dim camDir As Vector3
    Dim camDirOrig As Vector3
    Dim dot40mmBullet As Short = 0
    ''' <summary>
    ''' Spacing between 20mm scare passes; it is reduced only when a 20mm round is fired.
    ''' </summary>
    Dim dot20mmTimeScarePeds As Double = 0
    Dim bNoiseFX = False
    Dim bCrosshair As Boolean = True
    Dim playerPosAux As Vector3
    Dim trainList As New List(Of trains)

    ''' <summary>
    ''' Ticks left to jitter camAC130, and how far each jitter moves it.
    ''' </summary>
    Dim shakeCam As Double = 0
    Dim shakeCamAmount As Double = 0
    ''' <summary>
    ''' Zoom for the bDeadEye aim camera, and for camAC130 through the gamepad shoulders, held
    ''' between 10 and 50.
    ''' </summary>
    Dim camDEAimFOV As Short = 50
    Dim camDEDir As Vector3
    ''' <summary>
    ''' Scales the plane's forward speed; fakeKeyDown keeps it between 0.5 and 2.
    ''' </summary>
    Dim planeSpeedMultiplier As Double = 1
    Dim camHeight As Double = 0
    Dim camHeightAux As Double = 0
    ''' <summary>
    ''' Set when drawing throws, which turns on the rectangle crosshair later in the same handler.
    ''' </summary>
    Dim bErroDraw As Boolean = False
    Dim maxDistFindTargets As Double
    ''' <summary>
    ''' Counts down by Interval before loadAux runs; 100 at Interval 10 is the tenth tick.
    ''' </summary>
    Dim loadDelay As Short = 100
    Dim bDisableTextures As Boolean = False
    Dim camFOV As Double = 50
    Dim camAimHUDObj As GTA.Object = Nothing
    Dim sVersion As String = "1.1"

    Private hkActivate1 As Keys
    Private hkActivate2 As Keys
    Private hkShoot As Keys
    Private hkChangeGun As Keys
    Private hkNightvision As Keys
    Private hkCameraMode As Keys
    Private hkSwTo105mm As Keys
    Private hkSwTo40mm As Keys
    Private hkSwTo20mm As Keys
    Private hkSpeedUp As Keys
    Private hkSpeedDown As Keys
    Private texCr20 As GTA.Texture
    Private texCr40 As GTA.Texture
    Private texCr105 As GTA.Texture
    Private tex20 As GTA.Texture
    Private tex40 As GTA.Texture
    Private tex105 As GTA.Texture
    Private tex20mmTrace As GTA.Texture
    Private texDEAim As GTA.Texture
    Dim bDeadEye As Boolean = False
    ''' <summary>
    ''' Cycles from 0 to 200 while aiming in bDeadEye mode; reaching 200 makes targetedObj refresh
    ''' its candidates and try the ground search.
    ''' </summary>
    Dim findTargetTime As Double
    ''' <summary>
    ''' Current bDeadEye lock, read by the fire routines and the HUD.
    ''' </summary>
    Dim DETarget As targetFound
    ''' <summary>
    ''' Shots still queued for a 40mm or 20mm burst in bDeadEye mode.
    ''' </summary>
    Dim DEShoots As Short = 0
    Dim DEPossibleTargetVeh As GTA.Vehicle()
    Dim DEPossibleTargetPed As Ped()

    Private myHeight As Double
    Private myWidth As Double
    Private height_coef As Double
    Private width_coef As Double
    Dim bUseCustomResolution As Boolean = False

    ''' <summary>
    ''' Gamepad state read once per tick in general_tick and reused by the other handlers;
    ''' lastXControlCmd blocks further pad commands until it counts down.
    ''' </summary>
    Dim xControl As GamePadState
    Dim lastXControlCmd As Double = 0

    Dim bForceThermalVision As Boolean = False

    ''' <summary>
    ''' An Interval of 10 asks the host to raise Tick about every 10 ms.
    ''' </summary>
    Public Sub New()
        Interval = 10
    End Sub


    'Receives vector to rotate and angle in degrees
    Public Function rotateVec(vec As Vector3, angle As Double)
        ' Rotates vec about the vertical axis by angle degrees using the 2D rotation of X and Y,
        ' keeping Z. At 90 degrees, (1, 0, z) becomes about (0, 1, z). Callers assign the returned
        ' vector back.
        Dim a, b As Double
        Dim x As Double

        angle = angle * (3.1415 / 180) 'Convert to radians
        b = Math.Sin(angle)
        a = Math.Cos(angle)

        x = vec.X
        vec.X = (x * a) - (vec.Y * b)
        vec.Y = (x * b) + (vec.Y * a)

        Return vec
    End Function

    ''' <summary>
    ''' A new Random is seeded from the current millisecond on every call, so calls in the same
    ''' millisecond return the same value. The upper bound is exclusive: randomNumber(0, 5) gives 0
    ''' to 4.
    ''' </summary>
    Private Function randomNumber(min As Integer, max As Integer)
        Dim ran As New Random(DateTime.Now.Millisecond)
        Return ran.Next(min, max)
    End Function

    ''' <summary>
    ''' Refreshes DETarget.vec from the ped or vehicle it tracks, so the fire routines aim where the
    ''' target is now. A tracked entity that no longer exists drops the lock; a ground lock, with
    ''' neither flag set, keeps its stored vec.
    ''' </summary>
    Private Sub DETargetUpdateVec()
        If DETarget.bPed Then
            If Exists(DETarget.p) Then
                DETarget.vec = DETarget.p.Position
            Else
                DETarget.p = Nothing
                DETarget.bPed = False
                DETarget.valid = False
            End If
        ElseIf DETarget.bVeh Then
            If Exists(DETarget.v) Then
                DETarget.vec = DETarget.v.Position
            Else
                DETarget.v = Nothing
                DETarget.bVeh = False
                DETarget.valid = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows sMsg on screen for time milliseconds through the game's native print call.
    ''' </summary>
    Private Sub msg(sMsg As String, time As Integer)
        GTA.Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", _
            "STRING", sMsg, _
            time, _
            1)
    End Sub

    ''' <summary>
    ''' Keyboard presses go through fakeKeyDown, the same path the gamepad code uses, so both inputs
    ''' act alike.
    ''' </summary>
    Private Sub onKeyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyDown
        'Activate AC130 on the ground or in the air
        fakeKeyDown(e.Key)
    End Sub
    Private Sub onKeyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyUp
    End Sub

    ''' <summary>
    ''' Central input dispatcher for keyboard and gamepad. Activation keys toggle the session; every
    ''' other key is ignored outside one. In normal mode it handles weapon choice, speed, the 105mm
    ''' shot, night vision and camera mode; in bDeadEye mode the weapon keys, pressed while aiming
    ''' at a valid lock, also fire a shot or queue a burst.
    ''' </summary>
    Private Sub fakeKeyDown(key As Keys)
        ' A launched rocket blocks both activation keys; when the rocket object does not exist
        ' they are accepted.
        If (key = hkActivate1 OrElse key = hkActivate2) AndAlso (Not Exists(Rocket) OrElse (Exists(Rocket) AndAlso Not Rocket.Metadata.launched)) Then
            toggleONOff(key)
        ElseIf bInAC130 Then
            ' Cycles 0 → 1 → 2 → 0, but not while the rocket camera is showing.
            If key = hkChangeGun AndAlso Not camRocket.isActive Then
                currWeapon += 1
                If currWeapon > 2 Then currWeapon = 0
            End If

            ' The direct weapon keys select in both modes, before the bDeadEye branch decides
            ' whether they fire.
            If key = hkSwTo105mm Then
                currWeapon = 0
            ElseIf key = hkSwTo40mm Then
                currWeapon = 1
            ElseIf key = hkSwTo20mm Then
                currWeapon = 2
            End If

            'If not deadEye then do the normal stuff 
            If Not bDeadEye Then
                ' Each press changes speed by 0.1, then it is clamped: from 1.95, one hkSpeedUp
                ' press gives 2.05, which is cut back to 2.
                If key = hkSpeedUp Then
                    planeSpeedMultiplier += 0.1
                End If

                If key = hkSpeedDown Then
                    planeSpeedMultiplier -= 0.1
                End If

                If planeSpeedMultiplier > 2 Then
                    planeSpeedMultiplier = 2
                ElseIf planeSpeedMultiplier < 0.5 Then
                    planeSpeedMultiplier = 0.5
                End If

                ' Every hkShoot press in normal mode raises the wanted level to 2, whichever
                ' weapon is selected.
                If key = hkShoot Then
                    Player.Character.WantedByPolice = True
                    GTA.Native.Function.Call("ALTER_WANTED_LEVEL_NO_DROP", Player, 2)
                    GTA.Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Player, 2)
                End If

                'Fire 105mm
                If key = hkShoot AndAlso currWeapon = 0 AndAlso Not Rocket.Metadata.launched Then
                    ' Only the 105mm fires per key press; the 40mm and 20mm read hkShoot as held
                    ' in their own routines each tick.
                    fire105mm(True)
                End If

                If key = hkNightvision AndAlso Not Rocket.Metadata.launched Then
                    ' Lights are cleared and the refresh timer set below zero, so the next NVTick
                    ' rescans under the new mode. Mode 2 falls back to 0 on the GameEpisode.GTAIV
                    ' episode unless bForceThermalVision is set.
                    ClearNVLists()
                    timeWaitRefreshNV = -10
                    GTA.Native.Function.Call("CLEAR_TIMECYCLE_MODIFIER")
                    NightVisionMode += 1
                    If NightVisionMode > 2 Then NightVisionMode = 0
                    If NightVisionMode = 2 Then
                        If Not bForceThermalVision AndAlso Game.CurrentEpisode = GameEpisode.GTAIV Then
                            NightVisionMode = 0
                        Else
                            GTA.Native.Function.Call("SET_TIMECYCLE_MODIFIER", "death")
                            bResetTimeCycle = True
                        End If
                    End If
                End If

                ' Cycles 0 → 1 → 2 → 0 and reports the choice for 3 seconds; only the 105mm uses
                ' camMode.
                If key = hkCameraMode AndAlso Not Rocket.Metadata.launched Then
                    camMode += 1
                    If camMode > 2 Then camMode = 0

                    If camMode = 0 Then
                        msg("105mm Normal camera", 3000)
                    ElseIf camMode = 1 Then
                        msg("105mm Camera on board", 3000)
                    Else
                        msg("105mm Ground camera", 3000)
                    End If
                End If
            Else 'DeadEye stuff
                'If deadeye start the aiming cam
                If key = Keys.RButton Then
                    ' In bDeadEye mode the right mouse button is read as a fixed key, not
                    ' hkChangeGun; the aim camera is deactivated and activated again so it
                    ' restarts.
                    Player.Character.Task.ClearAll()
                    Player.Character.Weapons.inSlot(WeaponSlot.Unarmed).Select()
                    camDEAim.Deactivate()
                    camDEDir = Game.CurrentCamera.Direction
                    If Not camDEAim.isActive Then camDEAim.Activate()
                End If


                ' The 105mm fires only while aim input is held and the lock is valid;
                ' resetPlanePos first moves the plane, and camAC130 with it, above the player, and
                ' the rocket leaves from near camAC130.
                If key = hkSwTo105mm AndAlso Not Rocket.Metadata.launched AndAlso DETarget.valid AndAlso (Game.isGameKeyPressed(GameKey.Aim) OrElse (xControl.IsConnected AndAlso xControl.IsButtonDown(Buttons.LeftTrigger))) Then
                    currWeapon = 0
                    If DETarget.valid Then
                        resetPlanePos()
                        fire105mm(True)
                    End If
                End If

                ' Queues 10 shots for the 40mm and, below, 20 for the 20mm; general_tick spends
                ' them one per cooldown.
                If key = hkSwTo40mm AndAlso DETarget.valid Then
                    If Game.isGameKeyPressed(GameKey.Aim) OrElse (xControl.IsConnected AndAlso xControl.IsButtonDown(Buttons.LeftTrigger)) Then
                        currWeapon = 1
                        resetPlanePos()
                        DEShoots = 10
                    End If
                End If

                If key = hkSwTo20mm AndAlso DETarget.valid Then
                    If Game.isGameKeyPressed(GameKey.Aim) OrElse (xControl.IsConnected AndAlso xControl.IsButtonDown(Buttons.LeftTrigger)) Then
                        currWeapon = 2
                        resetPlanePos()
                        DEShoots = 20
                    End If
                End If

            End If
        End If
    End Sub

#Region "Toggle call/cancel AC130"
    ''' <summary>
    ''' Starts or ends a session. While the death or arrest cooldown is above 1 it only reports the
    ''' seconds left, rounded, so 3400 shows as 3. Starting resets state, records the wanted level,
    ''' places plane and camera and, in normal mode, hides the player; ending restores the player,
    ''' wanted level, cameras and lights. key matters only when starting, where hkActivate2 selects
    ''' bDeadEye mode.
    ''' </summary>
    Private Sub toggleONOff(key As Keys)
        If timeWaitResetDeathArrest > 1 Then
            bInAC130 = False 'Force the reset on the main cycle

            msg("Reseting AC130 script, wait " & Math.Round(timeWaitResetDeathArrest / 1000).ToString() & " s...", 2000)
            Return
        End If

        If Not bInAC130 Then
            msg("Calling AC130...", 2000)
            ' Reset clears bDeadEye, so bDeadEye has to be set after this call.
            Reset()
            bWasWanted = GTA.Native.Function.Call(Of Boolean)("is_wanted_level_greater", Player, 0)
            bDeadEye = (key = hkActivate2)
            currWeapon = 0
            camMode = 0
            NightVisionMode = 0
            ' vecOriginalPos is where the player is put back on leaving normal mode.
            vecOriginalPos = Player.Character.Position
            playerPosAux = vecOriginalPos

            Try
                ' The objects are recreated if they no longer exist since loadAux.
                If Not Exists(Rocket) Then
                    createObject(Rocket, "cj_rpg_rocket", Vector3.Zero, 10)
                End If

                If Not Exists(plane) Then
                    createObject(plane, "cj_plane_1", Vector3.Zero, 10)
                End If

                GTA.Native.Function.Call("SET_OBJECT_COLLISION", Rocket, True)
                GTA.Native.Function.Call("SET_OBJECT_COLLISION", plane, True)
                plane.Visible = True

                'If the list is populated after deleting the objects...
                For Each bullet In dot40mmList
                    If Exists(bullet.bullet) Then bullet.bullet.Delete()
                Next

                dot40mmList.Clear()

                ' Ten new shells spawn 30 units above the player, attached to the plane; here
                ' entries are added even if their object failed to spawn, and fire40mm replaces
                ' such entries later.
                For i As Short = 1 To 10
                    Dim createBullet As New dot40mm(vecOriginalPos + Vector3.WorldUp * 30, plane)
                    Wait(10)
                    dot40mmList.Add(createBullet)
                Next
            Catch
                ' Any failure here deletes the plane and rocket and stops, leaving bInAC130 false.
                msg("Error creating objects, try again...", 2000)
                If Exists(plane) Then plane.Delete()
                If Exists(Rocket) Then Rocket.Delete()
                Return 'Do not start the script
            End Try

            'Attach the rocket to the plane
            GTA.Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", Rocket, plane, False, 0, 0, 0, 0, 0, 0)
            ' The plane starts on heading 15; in normal mode general_tick turns it from input, and
            ' in bDeadEye mode updatePlaneMov keeps it circling.
            planeHeading = 15
            plane.Heading = planeHeading

            If Not bDeadEye Then
                ' Normal mode puts the hidden plane 200 units behind the player and 250 up;
                ' bDeadEye mode puts a visible plane 20 units ahead and 250 up.
                plane.Position = vecOriginalPos + Player.Character.Direction * -200 + Vector3.WorldUp * 250
                plane.Visible = False
            Else 'deadEye
                plane.Position = vecOriginalPos + Player.Character.Direction * 20 + Vector3.WorldUp * 250
                plane.Visible = True
            End If

            camAC130.Position = plane.Position
            camDir = plane.Direction
            ' camDir takes the plane's direction with Z set to -2, a steep downward tilt that the
            ' mouse later adjusts, and the camera direction is that vector turned 60 degrees about
            ' the vertical.
            camDir.Z = -2
            camDirOrig = camDir

            camAC130.Direction = rotateVec(camDir, 60)

            Rocket.Visible = False

            ' In normal mode the player is hidden, made proof to damage and given no collision
            ' while the view belongs to the plane camera; the fades cover the switch.
            If Not bDeadEye Then
                Game.FadeScreenOut(1000, True)
                Player.Character.Visible = False
                Player.Character.MakeProofTo(True, True, True, True, True)
                GTA.Native.Function.Call("SET_CHAR_COLLISION", Player.Character, False)
                Game.FadeScreenIn(500)

                bDraw20mmTrace = True
            End If

            ' Only normal mode takes control away; bDeadEye mode leaves the player on foot.
            If Not bDeadEye Then Player.CanControlCharacter = False

            bInAC130 = True
            msg("Our AC130 is on air...", 2000)
        Else
            ' Clears the wanted level only if it was zero when the session began.
            If Not bWasWanted Then
                Player.Character.WantedByPolice = False
                GTA.Native.Function.Call("ALTER_WANTED_LEVEL", Player, 0)
                GTA.Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Player, 0)
            End If
            Player.CanControlCharacter = True
            bInAC130 = False

            If Not bDeadEye Then
                Game.FadeScreenOut(1000, True)

                ' The player is detached, frozen while moved back to vecOriginalPos, then given
                ' back collision, visibility and normal damage.
                Player.Character.Detach()
                Player.Character.FreezePosition = True
                Player.Character.Position = vecOriginalPos
                GTA.Native.Function.Call("SET_CHAR_COLLISION", Player.Character, True)
                Player.Character.FreezePosition = False
                Player.Character.Visible = True
                Player.Character.MakeProofTo(False, False, False, False, False)
                Wait(500)
            End If
            plane.Visible = False

            Rocket.Visible = False
            camAC130.Deactivate()
            camRocket.Deactivate()
            camDEAim.Deactivate()
            NightVisionMode = 0

            ' Lights are released before the fade in.
            ClearNVLists()

            If Not bDeadEye Then Game.FadeScreenIn(500)
            msg("AC130 did his job...", 2000)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Moves the plane 1.5 units per tick against its Direction while turning it 0.4 degrees per
    ''' tick, so it circles: 900 ticks per lap cover 1350 units, a radius of about 215. camAC130
    ''' rides along so a bDeadEye rocket leaves from the plane.
    ''' </summary>
    Private Sub updatePlaneMov()
        plane.Position = plane.Position - plane.Direction * 1.5F
        plane.Heading = planeHeading
        planeHeading += 0.4
        If planeHeading > 360 Then planeHeading = 0
        camAC130.Position = plane.Position
    End Sub

    ''' <summary>
    ''' Places the plane 250 units above a point 5 units back along the camera view from the player,
    ''' puts camAC130 there and shows the plane, so bDeadEye shots start overhead.
    ''' </summary>
    Private Sub resetPlanePos()
        plane.Position = Player.Character.Position - Game.CurrentCamera.Direction * 5 + Vector3.WorldUp * 250
        camAC130.Position = plane.Position
        plane.Visible = True
    End Sub


    ''' <summary>
    ''' Looks for a lock along the game camera's line of sight, stores it in DETarget and returns
    ''' True when one is found. Candidates come from within 200 of a point 100 ahead of the camera.
    ''' A vehicle wins first, then a live ped; when findTargetTime has reached 200 it marches along
    ''' the ray for ground; a dead ped on the ray is the last choice.
    ''' </summary>
    Private Function targetedObj(pos As Vector3, maxDist As Double)
        Dim findTarget As Ped = Nothing
        Dim findTargetDist As Double
        Dim rayPoint As GTA.Vector3
        Dim vec As Vector3 = pos

        ' The lock is dropped only on the refresh cycle, so between refreshes it stays valid after
        ' the view moves off it.
        If findTargetTime >= 200 Then DETarget.valid = False
        If findTargetTime >= 200 OrElse Not Exists(DEPossibleTargetVeh) OrElse Not Exists(DEPossibleTargetPed) Then
            DEPossibleTargetVeh = GTA.World.GetVehicles(Game.CurrentCamera.Position + Game.CurrentCamera.Direction * 100, 200)
            DEPossibleTargetPed = GTA.World.GetPeds(Game.CurrentCamera.Position + Game.CurrentCamera.Direction * 100, 200)
        End If

        ' An entity counts as on the ray when it lies within 1.5 of the ray point at its own
        ' distance: for a vehicle 40 from the camera, that point is the camera position plus 40
        ' times the view direction. The player's own vehicle is skipped.
        For Each veh In DEPossibleTargetVeh
            If Exists(veh) AndAlso veh <> Player.Character.CurrentVehicle Then
                findTargetDist = veh.Position.DistanceTo(Game.CurrentCamera.Position)
                rayPoint = Game.CurrentCamera.Position + Game.CurrentCamera.Direction * findTargetDist

                If veh.Position.DistanceTo(rayPoint) < 1.5 Then
                    DETarget.reset()
                    DETarget.v = veh
                    DETarget.bVeh = True
                    DETarget.valid = True
                    Return True
                End If
            End If
        Next

        'Find the closest priority ped
        Dim ground As Vector3


        ' Dead peds on the ray are only remembered, the last one found being kept, so a live ped
        ' later in the list still wins.
        For Each nearPed In DEPossibleTargetPed
            If Exists(nearPed) AndAlso nearPed <> Player.Character Then
                findTargetDist = nearPed.Position.DistanceTo(Game.CurrentCamera.Position)
                rayPoint = Game.CurrentCamera.Position + Game.CurrentCamera.Direction * findTargetDist

                If nearPed.Position.DistanceTo(rayPoint) < 1.5 Then
                    If Not nearPed.isAlive OrElse nearPed.Health <= 0 Then
                        findTarget = nearPed
                    Else
                        DETarget.reset()
                        DETarget.p = nearPed
                        DETarget.bPed = True
                        DETarget.valid = True
                        Return True
                    End If
                End If
            End If
        Next

        If findTargetTime >= 200 Then
            ' The march starts at pos, the head, and steps half a view direction at a time,
            ' stopping at the first step within 1 unit of the ground found there, and giving up
            ' once the step is maxDist from the player. With maxDistFindTargets 200 and a unit
            ' direction that is up to about 400 steps. Steps within 3 of the player skip the
            ' ground test.
            While vec.DistanceTo(Player.Character.Position) < maxDist ' Find the first obstacle Or terrain
                vec += Game.CurrentCamera.Direction / 2
                If vec.DistanceTo(Player.Character.Position) < 3 Then Continue While
                ground = GTA.World.GetGroundPosition(vec, GTA.GroundType.Closest)

                If vec.DistanceTo(ground) <= 1 Then
                    DETarget.reset()
                    DETarget.vec = vec
                    DETarget.valid = True
                    Return True
                End If
            End While
        End If

        'We did not found a vec target to launch, so output to the first ped or at least to a valid ped
        If Exists(findTarget) Then
            ' A dead ped is used only when no vehicle, live ped or ground point was found.
            DETarget.reset()
            DETarget.p = findTarget
            DETarget.bPed = True
            DETarget.valid = True
            Return True
        End If

        Return False
    End Function


#Region "AC130 MAIN CYCLE"
    ''' <summary>
    ''' Main loop, run every tick. It runs loadAux after the start delay, reads the gamepad and maps
    ''' its buttons to keys, then, in a session, ends it on death or arrest, runs bDeadEye aiming or
    ''' the normal-mode plane and camera, and calls the three fire routines. Outside a session it
    ''' only clears a leftover timecycle modifier.
    ''' </summary>
    Private Sub general_tick(sender As Object, e As EventArgs) Handles MyBase.Tick
        If loadDelay > 0 Then
            loadDelay -= Me.Interval
            If loadDelay <= 0 Then loadAux()
        End If

        timeScript += 10
        If timeScript > 3000 Then timeScript = 0

        If timeWaitResetDeathArrest > 0 Then timeWaitResetDeathArrest -= intervalFix()

        xControl = GamePad.GetState(Microsoft.Xna.Framework.PlayerIndex.One)

        ' Pad commands are debounced: after one, the pad is ignored until lastXControlCmd counts
        ' down; 200 at intervalFix 10 is 20 ticks at 30 FPS.
        If lastXControlCmd <= 0 Then
            If xControl.IsConnected Then
                ' Outside a session the stick clicks toggle only while LeftTrigger is held; the
                ' left stick starts normal mode and the right stick bDeadEye mode.
                If bInAC130 OrElse xControl.IsButtonDown(Buttons.LeftTrigger) Then
                    If xControl.IsButtonDown(Buttons.LeftStick) Then toggleONOff(hkActivate1) : lastXControlCmd = 200
                    If xControl.IsButtonDown(Buttons.RightStick) Then toggleONOff(hkActivate2) : lastXControlCmd = 200
                End If

                If bInAC130 Then
                    If xControl.IsButtonDown(Buttons.A) Then
                        If Not bDeadEye Then
                            ' A stands in for hkShoot only with the 105mm, and fire40mm and
                            ' Fire20mm read A directly while held. This press sets no debounce;
                            ' repeats during a rocket flight do not fire again because fakeKeyDown
                            ' checks launched.
                            If currWeapon = 0 Then fakeKeyDown(hkShoot)
                        Else 'DE stuff
                            ' In bDeadEye mode, A with LeftTrigger fires the selected weapon
                            ' through its direct key, which is how fakeKeyDown fires a shot or
                            ' queues a burst.
                            If xControl.IsButtonDown(Buttons.LeftTrigger) Then
                                If currWeapon = 0 Then
                                    fakeKeyDown(hkSwTo105mm)
                                End If

                                If currWeapon = 1 Then
                                    fakeKeyDown(hkSwTo40mm)
                                End If

                                If currWeapon = 2 Then
                                    fakeKeyDown(hkSwTo20mm)
                                End If

                                lastXControlCmd = 200
                            End If
                        End If
                    End If

                    If xControl.IsButtonDown(Buttons.B) Then
                        lastXControlCmd = 100
                        fakeKeyDown(hkChangeGun)
                    End If

                    If xControl.IsButtonDown(Buttons.X) Then
                        lastXControlCmd = 100
                        fakeKeyDown(hkNightvision)
                    End If

                    If xControl.IsButtonDown(Buttons.Y) Then
                        lastXControlCmd = 100
                        fakeKeyDown(hkCameraMode)
                    End If
                End If
            End If
        Else
            lastXControlCmd -= intervalFix()
        End If

        If bInAC130 Then
            'If the ped running the script dead reset everything
            If (timeScript Mod 100 = 0) AndAlso (Player.Character.Health <= 0 OrElse GTA.Native.Function.Call(Of Boolean)("IS_PLAYER_BEING_ARRESTED")) Then
                ' Death or arrest is checked every ten ticks; ending the session this way starts a
                ' 5000 cooldown during which toggleONOff refuses to start again.
                If Not bDeadEye Then 'toggle both so it will not get confuse with bDeadEye variable check
                    toggleONOff(hkActivate1)
                Else
                    toggleONOff(hkActivate2)
                End If
                timeWaitResetDeathArrest = 5000
                Return
            End If

            If bDeadEye Then
                If Game.isGameKeyPressed(GameKey.Aim) OrElse (xControl.IsConnected AndAlso xControl.IsButtonDown(Buttons.LeftTrigger)) Then
                    Player.Character.Task.ClearAll()
                    Player.Character.Weapons.inSlot(WeaponSlot.Unarmed).Select()

                    ' The lock is refreshed from its entity, and a new search runs only when no
                    ' burst is queued and no rocket flies, so a burst keeps its target.
                    DETargetUpdateVec()
                    If Player.Character.isAlive AndAlso DEShoots <= 0 AndAlso Not Rocket.Metadata.launched Then
                        targetedObj(Player.Character.GetBonePosition(Bone.Head), maxDistFindTargets)
                    End If

                    ' findTargetTime cycles 0 → 200 → 0 while aiming; the tick that sees 200 lets
                    ' targetedObj refresh, then resets it.
                    If findTargetTime >= 200 Then
                        findTargetTime = 0
                    Else
                        findTargetTime += intervalFix()
                    End If

                    If DETarget.valid Then
                        drawTargetedHUD(DETarget)
                    End If
                End If

                ' The aim camera follows aim input: on while the aim key or LeftTrigger is held,
                ' off otherwise.
                If Not (Game.isGameKeyPressed(GameKey.Aim) OrElse (xControl.IsConnected AndAlso xControl.IsButtonDown(Buttons.LeftTrigger))) AndAlso camDEAim.isActive Then
                    camDEAim.Deactivate()
                ElseIf (Game.isGameKeyPressed(GameKey.Aim) OrElse (xControl.IsConnected AndAlso xControl.IsButtonDown(Buttons.LeftTrigger))) AndAlso Not camDEAim.isActive Then
                    camDEAim.Activate()
                End If

                If camDEAim.isActive Then
                    ' Without the middle button, the aim camera sits at the head, half a unit
                    ' forward, looks where the game camera looks, and turns the on-foot player to
                    ' match. Holding the button makes vertical mouse motion zoom instead.
                    If Not Game.Mouse.isButtonDown(MouseButtons.Middle) Then
                        camDEAim.Position = Player.Character.GetBonePosition(Bone.Head) + Player.Character.Direction / 2
                        camDEAim.FOV = camDEAimFOV

                        If Exists(Game.DefaultCamera) Then camDEAim.Direction = Game.DefaultCamera.Direction
                        If Not Exists(Player.Character.CurrentVehicle) Then Player.Character.Heading = camDEAim.Heading
                    Else
                        ' CShort rounds: from 50, a Movement.Y of -0.26 gives 47.4 and a FOV of
                        ' 47.
                        camDEAimFOV = CShort(camDEAimFOV + Game.Mouse.Movement.Y * 10)

                        If camDEAimFOV < 10 Then
                            camDEAimFOV = 10
                        ElseIf camDEAimFOV > 50 Then
                            camDEAimFOV = 50
                        End If

                        camDEAim.FOV = camDEAimFOV
                    End If

                    ' Shoulder buttons zoom one step per tick within the same 10 to 50 range.
                    If xControl.IsConnected Then
                        If xControl.IsButtonDown(Buttons.LeftShoulder) Then
                            camDEAimFOV += 1
                        ElseIf xControl.IsButtonDown(Buttons.RightShoulder) Then
                            camDEAimFOV -= 1
                        End If

                        If camDEAimFOV < 10 Then
                            camDEAimFOV = 10
                        ElseIf camDEAimFOV > 50 Then
                            camDEAimFOV = 50
                        End If

                        camDEAim.FOV = camDEAimFOV
                    End If
                End If

                ' Queued shells are spent one per weapon cooldown while the target stays valid.
                ' A lost target drops the rest of the queue.
                If DEShoots > 0 Then
                    DETargetUpdateVec()

                    If DETarget.valid Then
                        ' Not timeShoot40mm > 0 means the cooldown is at or below zero, so one
                        ' queued shot is spent per cooldown; passing True makes the fire routine
                        ' skip its own key test.
                        If currWeapon = 1 AndAlso Not timeShoot40mm > 0 Then
                            DEShoots -= 1
                            fire40mm(True)
                        ElseIf currWeapon = 2 AndAlso Not timeShoot20mm > 0 Then
                            DEShoots -= 1
                            Fire20mm(True)
                        End If
                    Else
                        DEShoots = 0
                    End If
                End If
            Else
                ' In normal mode the aim camera stays off and the shoulder buttons zoom camAC130
                ' instead, through the same clamped camDEAimFOV.
                If camDEAim.isActive Then camDEAim.Deactivate()

                If xControl.IsConnected Then
                    If xControl.IsButtonDown(Buttons.LeftShoulder) Then
                        camDEAimFOV += 1
                    ElseIf xControl.IsButtonDown(Buttons.RightShoulder) Then
                        camDEAimFOV -= 1
                    End If

                    If camDEAimFOV < 10 Then
                        camDEAimFOV = 10
                    ElseIf camDEAimFOV > 50 Then
                        camDEAimFOV = 50
                    End If

                    camAC130.FOV = camDEAimFOV
                End If
            End If

            'Activate the camAC130 as you know
            If camDelay > 0 Then
                ' camDelay falls 10 per tick; when it runs out, the HUD overlays come back.
                camDelay -= 10
                If camDelay <= 0 Then bCancelLights = False
            End If

            ' Once camDelay is spent the rocket camera is dropped and, in normal mode, camAC130
            ' takes over; fire105mm runs after this and can turn the rocket camera on again while
            ' the rocket flies.
            If camRocket.isActive Then
                If camRocket.Direction.Z < 0 AndAlso Not bDeadEye Then plane.Visible = False
                If camDelay <= 0 Then
                    If Not bDeadEye Then plane.Visible = False
                    camRocket.Deactivate()
                    If Not bDeadEye Then camAC130.Activate()
                End If
            End If

            ' The fire routines run even without input, since they also count down cooldowns and
            ' move shells and rockets already in flight.
            If Exists(plane) Then
                fire105mm()
                fire40mm()
                Fire20mm()

                If Not bDeadEye Then
                    If (timeScript Mod 100 = 0) Then
                        ' Every ten ticks the hidden player is moved to 10 units above the ground
                        ' under the view if more than 25 away; in between, Velocity set to the
                        ' remaining offset draws the player toward that point.
                        playerPosAux = getGroundPos(camAC130.Position, camAC130.Direction, GTA.GroundType.NextAboveCurrent) + Vector3.WorldUp * 10
                        If playerPosAux.DistanceTo(Player.Character.Position) > 25 Then
                            Player.Character.FreezePosition = True
                            Player.Character.FreezePosition = False
                            Player.Character.Position = playerPosAux
                            Player.Character.Heading = camAC130.Heading
                        End If
                    End If

                    Player.Character.Velocity = playerPosAux - Player.Character.Position

                    If NightVisionMode > 0 Then
                        NVTick()
                    End If

                    ' A and D, or the triggers on a pad, turn the plane 1.1 degrees per tick;
                    ' these keys are fixed, not read from settings.
                    If Game.isKeyPressed(Keys.A) Then
                        planeHeading += 1.1
                    ElseIf Game.isKeyPressed(Keys.D) Then
                        planeHeading -= 1.1
                    End If

                    If xControl.IsConnected Then
                        If xControl.IsButtonDown(Buttons.LeftTrigger) Then
                            planeHeading += 1.1
                        ElseIf xControl.IsButtonDown(Buttons.RightTrigger) Then
                            planeHeading -= 1.1
                        End If
                    End If


                    If planeHeading > 360 Then planeHeading = 0

                    plane.Heading = planeHeading

                    ' Forward speed per tick depends on the weapon: 0.4, 0.3 or 0.2 units times
                    ' planeSpeedMultiplier, so the 40mm at 1.5 moves 0.45 units per tick.
                    If currWeapon = 0 Then
                        plane.Position = plane.Position - plane.Direction * 0.4F * planeSpeedMultiplier
                    ElseIf currWeapon = 1 Then
                        plane.Position = plane.Position - plane.Direction * 0.3F * planeSpeedMultiplier
                    Else
                        plane.Position = plane.Position - plane.Direction * 0.2F * planeSpeedMultiplier
                    End If

                    If Not camAC130.isActive Then camAC130.Activate()

                    ' Mouse motion steers the view; a moved left stick replaces it, scaled by 0.05
                    ' with Y inverted.
                    Dim mouse As System.Drawing.PointF = Game.Mouse.Movement


                    If xControl.IsConnected Then
                        If xControl.ThumbSticks.Left.X <> 0 OrElse xControl.ThumbSticks.Left.Y <> 0 Then
                            mouse.X = xControl.ThumbSticks.Left.X * 0.05
                            mouse.Y = xControl.ThumbSticks.Left.Y * -0.05
                        End If
                    End If

                    ' camAC130 sits along its own view from the plane: 150 units out for the
                    ' 105mm, 220 for the 40mm and 250 plus camHeight for the 20mm, nearer the
                    ' ground for smaller guns, with mouse sensitivity divided down for them.
                    If currWeapon = 0 Then
                        camAC130.Position = plane.Position + camAC130.Direction * 150
                    ElseIf currWeapon = 1 Then
                        camAC130.Position = plane.Position + camAC130.Direction * 220
                        mouse.X /= 2
                        mouse.Y /= 2.5
                    ElseIf currWeapon = 2 Then
                        ' camHeightAux is camDir.Z times 7, rounded, and camHeight steps toward it
                        ' by one per tick. With camDir.Z at -2 the goal is -14, so over 14 ticks
                        ' the 20mm camera settles 236 units along the view.
                        camHeightAux = Math.Round(camDir.Z * 7)
                        If camHeight <> camHeightAux AndAlso camHeight < camHeightAux Then
                            camHeight += 1
                        ElseIf camHeight <> camHeightAux AndAlso camHeight > camHeightAux Then
                            camHeight -= 1
                        End If

                        camAC130.Position = plane.Position + camAC130.Direction * (250 + camHeight)
                        mouse.X /= 4
                        mouse.Y /= 5
                    End If

                    If Not Game.Mouse.isButtonDown(MouseButtons.Middle) Then
                        ' Horizontal mouse motion turns camDir by -20 degrees per unit; vertical
                        ' motion changes Z, at half rate while Z is above -1. Z stays within -4 to
                        ' 0, or -3.5 to 0 for the 20mm; with a horizontal part of length 1, a Z of
                        ' -2 looks about 63 degrees below the horizon.
                        camDir = rotateVec(camDir, mouse.X * -20)
                        If camDir.Z > -1 Then
                            camDir.Z -= mouse.Y / 2
                        Else
                            camDir.Z -= mouse.Y

                        End If

                        If currWeapon = 2 AndAlso camDir.Z < -3.5 Then
                            camDir.Z = -3.5
                        ElseIf camDir.Z < -4 Then
                            camDir.Z = -4
                        ElseIf camDir.Z > 0 Then
                            camDir.Z = 0
                        End If

                        camAC130.Direction = camDir
                    Else
                        ' Middle button held: vertical mouse motion zooms camAC130 between FOV 1
                        ' and 100 instead of turning it.
                        camFOV += Game.Mouse.Movement.Y * 10

                        If camFOV < 1 Then
                            camFOV = 1
                        ElseIf camFOV > 100 Then
                            camFOV = 100
                        End If

                        camAC130.FOV = camFOV
                    End If

                    If shakeCam > 0 Then
                        camAC130.Position = camAC130.Position.Around(shakeCamAmount)
                        shakeCam -= 1
                    End If
                Else
                    updatePlaneMov()
                End If
            End If
        Else 'NO AC130
            ' Runs once after a session that applied a timecycle modifier.
            If bResetTimeCycle Then
                ClearNVLists()
                bResetTimeCycle = False
                GTA.Native.Function.Call("CLEAR_TIMECYCLE_MODIFIER")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lock for bDeadEye mode. bPed or bVeh says whether p or v is tracked; with neither set the
    ''' lock is the ground point vec. reset clears the entity, flags and valid but keeps vec.
    ''' </summary>
    Private Class targetFound
        Public p As Ped
        Public v As Vehicle
        Public vec As Vector3
        Public bPed As Boolean
        Public bVeh As Boolean
        Public valid As Boolean

        Public Sub reset()
            bPed = False
            bVeh = False
            p = Nothing
            v = Nothing
            valid = False
        End Sub

        Public Sub New()
            p = Nothing
            v = Nothing
            vec = Vector3.Zero
            bPed = False
            bVeh = False
            valid = False

        End Sub
    End Class
#End Region

#Region "DEAD EYE HUD Auxiliary draw function"
    ''' <summary>
    ''' Marks the current lock. A ground lock gets one translucent red checkpoint on the ground,
    ''' scaled to its camera distance divided by 25. An entity lock gets eight checkpoints in a
    ''' cross around it, laid out in screen space using camAimHUDObj, placed behind the camera with
    ''' its rotation, as a frame.
    ''' </summary>
    Private Sub drawTargetedHUD(target As targetFound)
        Dim z As Double
        Dim scale As Double
        Dim vecAux As Vector3
        Dim ground As Vector3

        If Not target.bPed AndAlso Not target.bVeh Then
            ground = target.vec.ToGround
            scale = ground.DistanceTo(Game.CurrentCamera.Position) / 25
            GTA.Native.Function.Call("DRAW_CHECKPOINT_WITH_ALPHA", ground.X, ground.Y, ground.Z, scale, 255, 0, 0, 75)
        Else
            camAimHUDObj.Position = Game.CurrentCamera.Position - Game.CurrentCamera.Direction * 20
            camAimHUDObj.Rotation = Game.CurrentCamera.Rotation

            If target.bPed Then
                vecAux = target.p.Position
                scale = target.p.Position.DistanceTo(Game.CurrentCamera.Position) / 100
                z = 2 * 0.1
            ElseIf target.bVeh Then
                vecAux = target.v.Position
                scale = target.v.Position.DistanceTo(Game.CurrentCamera.Position) / 100
                z = 2 * 0.25

            End If

            ' Position minus GetOffsetPosition(RelativeTop × k) moves k along the frame's down
            ' direction, and RelativeBottom moves up. For a ped z is 0.2, so points land 0.4 and
            ' 0.8 below, then 0.4 and 0.8 above the centre; the next step returns to the centre,
            ' and the side steps repeat this to each side, leaving the middle clear.
            vecAux += camAimHUDObj.Position - camAimHUDObj.GetOffsetPosition(Vector3.RelativeTop * 2 * z)

            GTA.Native.Function.Call("DRAW_CHECKPOINT", vecAux.X, vecAux.Y, vecAux.Z, 1 * scale, 255, 0, 0)
            vecAux += camAimHUDObj.Position - camAimHUDObj.GetOffsetPosition(Vector3.RelativeTop * 2 * z)
            GTA.Native.Function.Call("DRAW_CHECKPOINT", vecAux.X, vecAux.Y, vecAux.Z, 1 * scale, 255, 0, 0)
            vecAux += camAimHUDObj.Position - camAimHUDObj.GetOffsetPosition(Vector3.RelativeBottom * 6 * z)
            GTA.Native.Function.Call("DRAW_CHECKPOINT", vecAux.X, vecAux.Y, vecAux.Z, 1 * scale, 255, 0, 0)
            vecAux += camAimHUDObj.Position - camAimHUDObj.GetOffsetPosition(Vector3.RelativeBottom * 2 * z)
            GTA.Native.Function.Call("DRAW_CHECKPOINT", vecAux.X, vecAux.Y, vecAux.Z, 1 * scale, 255, 0, 0)
            vecAux += camAimHUDObj.Position - camAimHUDObj.GetOffsetPosition(Vector3.RelativeTop * 4 * z)

            'side
            vecAux += camAimHUDObj.Position - camAimHUDObj.GetOffsetPosition(Vector3.RelativeRight * 2 * z)
            GTA.Native.Function.Call("DRAW_CHECKPOINT", vecAux.X, vecAux.Y, vecAux.Z, 1 * scale, 255, 0, 0)
            vecAux += camAimHUDObj.Position - camAimHUDObj.GetOffsetPosition(Vector3.RelativeRight * 2 * z)
            GTA.Native.Function.Call("DRAW_CHECKPOINT", vecAux.X, vecAux.Y, vecAux.Z, 1 * scale, 255, 0, 0)
            vecAux += camAimHUDObj.Position - camAimHUDObj.GetOffsetPosition(Vector3.RelativeLeft * 6 * z)
            GTA.Native.Function.Call("DRAW_CHECKPOINT", vecAux.X, vecAux.Y, vecAux.Z, 1 * scale, 255, 0, 0)
            vecAux += camAimHUDObj.Position - camAimHUDObj.GetOffsetPosition(Vector3.RelativeLeft * 2 * z)
            GTA.Native.Function.Call("DRAW_CHECKPOINT", vecAux.X, vecAux.Y, vecAux.Z, 1 * scale, 255, 0, 0)
        End If
    End Sub
#End Region

#Region "function to fire 20mm cannon"
    ''' <summary>
    ''' Counts down the 20mm cooldown and fires once it is at or below zero. A shot needs the 20mm
    ''' selected and either a bDeadEye request or, in normal mode, hkShoot or pad A held. Each shot
    ''' sends three bullets, may make nearby peds flee, pushes down and breaks a random door on
    ''' vehicles near the aim point, and shakes the camera briefly.
    ''' </summary>
    Private Sub Fire20mm(Optional bDeadEyeShoot As Boolean = False)
        Dim startvec As Vector3
        Dim vec As Vector3
        Dim ground As Vector3
        Dim fleePos As Vector3

        If timeShoot20mm > 0 Then
            timeShoot20mm -= intervalFix()
        Else
            If currWeapon = 2 AndAlso (bDeadEyeShoot OrElse (Not bDeadEye AndAlso (Game.isKeyPressed(hkShoot) OrElse (xControl.IsConnected AndAlso xControl.IsButtonDown(Buttons.A)))) OrElse DEShoots > 0) Then
                ' A cooldown of 20 lasts two ticks at 30 FPS, where intervalFix is 10.
                timeShoot20mm = 20
                Dim door As Short = 0, tmpVeh As GTA.Vehicle, nearPed As Ped
                If Not bDeadEye Then
                    startvec = Game.CurrentCamera.Position + Game.CurrentCamera.Direction * 10
                Else
                    startvec = DETarget.vec + Vector3.WorldUp * 50
                End If

                If Not bDeadEye Then
                    bDraw20mmTrace = True

                    PlaySound(".\scripts\AC130Files\20mm.wav")

                    ' Normal mode fires from the camera toward three points 300 units along the
                    ' view, jittered by Around so the rounds spread.
                    startvec = Game.CurrentCamera.Position
                    vec = Game.CurrentCamera.Position.Around(2) + Game.CurrentCamera.Direction * 300
                    GTA.Native.Function.Call("FIRE_SINGLE_BULLET", startvec.X, startvec.Y, startvec.Z, vec.X, vec.Y, vec.Z, 1000)
                    vec = Game.CurrentCamera.Position.Around(1) + Game.CurrentCamera.Direction * 300
                    GTA.Native.Function.Call("FIRE_SINGLE_BULLET", startvec.X, startvec.Y, startvec.Z, vec.X, vec.Y, vec.Z, 1000)
                    vec = Game.CurrentCamera.Position.Around(1) + Game.CurrentCamera.Direction * 300
                    GTA.Native.Function.Call("FIRE_SINGLE_BULLET", startvec.X, startvec.Y, startvec.Z, vec.X, vec.Y, vec.Z, 1000)
                Else
                    PlaySound(".\scripts\AC130Files\20mm2.wav")

                    ' bDeadEye mode fires from 50 above the lock down to the ground beneath it,
                    ' spread 0.5 around a ped and 1.5 around anything else.
                    If DETarget.bPed Then
                        ground = DETarget.vec.ToGround
                        vec = ground.Around(0.5)
                    Else
                        ground = DETarget.vec.ToGround
                        vec = ground.Around(1.5)
                    End If

                    GTA.Native.Function.Call("FIRE_SINGLE_BULLET", startvec.X, startvec.Y, startvec.Z, vec.X, vec.Y, vec.Z, 1000)

                    If DETarget.bPed Then
                        ground = DETarget.vec.ToGround
                        vec = ground.Around(0.5)
                    Else
                        ground = DETarget.vec.ToGround
                        vec = ground.Around(1.5)
                    End If
                    GTA.Native.Function.Call("FIRE_SINGLE_BULLET", startvec.X, startvec.Y, startvec.Z, vec.X, vec.Y, vec.Z, 1000)

                    If DETarget.bPed Then
                        ground = DETarget.vec.ToGround
                        vec = ground.Around(0.5)
                    Else
                        ground = DETarget.vec.ToGround
                        vec = ground.Around(1.5)
                    End If
                    GTA.Native.Function.Call("FIRE_SINGLE_BULLET", startvec.X, startvec.Y, startvec.Z, vec.X, vec.Y, vec.Z, 1000)
                End If

                ' Scaring runs at most once per 50 units of dot20mmTimeScarePeds, which counts
                ' down only on shots. Peds within 7 of the impact flee from the player and are
                ' marked in Metadata, so each ped is told once.
                If dot20mmTimeScarePeds <= 0 Then
                    dot20mmTimeScarePeds = 50
                    If Not bDeadEye Then
                        fleePos = getGroundPos(startvec, Game.CurrentCamera.Direction, GTA.GroundType.Closest)
                    Else
                        fleePos = DETarget.vec
                    End If

                    For Each nearPed In GTA.World.GetPeds(fleePos, 7)
                        If Exists(nearPed) AndAlso nearPed <> Player.Character AndAlso Not nearPed.Metadata.flee Then
                            nearPed.Task.FleeFromChar(Player.Character, False)
                            nearPed.Metadata.flee = True
                        End If
                    Next
                Else
                    dot20mmTimeScarePeds -= intervalFix()
                End If

                door = 0

                ' vec is the last bullet's aim point; vehicles within 2 of it are pushed down and
                ' lose a door chosen from 0 to 4.
                For Each tmpVeh In GTA.World.GetVehicles(vec, 2) '2 = radius/length
                    If Exists(tmpVeh) Then
                        tmpVeh.ApplyForce(Vector3.WorldDown / 4)
                        door = randomNumber(0, 5)
                        GTA.Native.Function.Call("break_car_door", _
                                                 tmpVeh, door, _
                                                 False)
                    End If
                Next
                shakeCam = 1
                shakeCamAmount = 0.1
            End If

        End If

    End Sub
#End Region

#Region "function to fire the 40mm dot"
    ''' <summary>
    ''' Fires the 40mm and moves shells already fired. A shot takes the pooled shell at
    ''' dot40mmBullet, detaches it and launches it from the camera along the view, or in bDeadEye
    ''' mode drops it from 100 above the lock. Each later call pushes every launched shell and, on
    ''' impact or timeout, bursts it, reattaches it to the plane and hides it for reuse.
    ''' </summary>
    Private Sub fire40mm(Optional bShoot As Boolean = False)
        Dim vehColided As GTA.Vehicle()
        Dim veh As GTA.Vehicle

        If timeShoot40mm > 0 Then timeShoot40mm -= intervalFix()

        If currWeapon = 1 Then
            If (((Game.isKeyPressed(hkShoot) OrElse (xControl.IsConnected AndAlso xControl.IsButtonDown(Buttons.A))) AndAlso camAC130.isActive) OrElse bShoot) AndAlso timeShoot40mm <= 0 Then
                ' A cooldown of 50 is five ticks at 30 FPS.
                timeShoot40mm = 50

                'Detach from the  object

                If Exists(dot40mmList(dot40mmBullet).bullet) AndAlso Not dot40mmList(dot40mmBullet).launched Then
                    ' A shell still in flight or missing is not fired, but the index still moves
                    ' on below, so that press yields no shot.
                    dot40mmList(dot40mmBullet).launched = True
                    dot40mmList(dot40mmBullet).bullet.Detach()
                    'Actually put the dot in the position where the camera is aiming
                    If Not bDeadEye Then
                        dot40mmList(dot40mmBullet).bullet.Position = camAC130.Position
                        ' dir is applied as a force on every later tick, pushing the shell along
                        ' the view it was fired on.
                        dot40mmList(dot40mmBullet).dir = camAC130.Direction * 100
                    Else
                        dot40mmList(dot40mmBullet).bullet.Position = DETarget.vec + Vector3.WorldUp * 100
                    End If
                    dot40mmList(dot40mmBullet).initialPos = dot40mmList(dot40mmBullet).bullet.Position
                    GTA.Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", dot40mmList(dot40mmBullet).bullet, 1)

                    If Not bDeadEye Then
                        PlaySound(".\scripts\AC130Files\40mm.wav")
                    Else
                        PlaySound(".\scripts\AC130Files\40mm2.wav")
                    End If

                    shakeCam = 2
                    shakeCamAmount = 0.3
                End If

                ' The index wraps round the pool: with ten shells, 9 goes to 0.
                dot40mmBullet += 1
                If dot40mmBullet > dot40mmList.Count - 1 Then dot40mmBullet = 0
            End If
        End If

        ' Iterating a copy lets the loop replace missing entries in the list as it goes.
        For Each bullet In dot40mmList.ToArray()
            If Exists(bullet.bullet) Then
                If bullet.launched Then
                    ' A shell bursts when it touches something more than 20 units from the plane,
                    ' contacts near the plane not counting, or when timeOut reaches 1000, about
                    ' 100 ticks at 30 FPS.
                    If ((bullet.bullet.Position.DistanceTo(plane.Position) > 20) AndAlso GTA.Native.Function.Call(Of Boolean)("HAS_OBJECT_COLLIDED_WITH_ANYTHING", bullet.bullet)) OrElse bullet.timeOut >= 1000 Then
                        bullet.timeOut = 0
                        bullet.launched = False

                        If Not bDeadEye Then
                            GTA.Native.Function.Call("trigger_PTFX", "exp_grenade", bullet.bullet.Position.X, bullet.bullet.Position.Y, bullet.bullet.Position.Z, 0, 0, 0, 0.5)
                        Else
                            GTA.Native.Function.Call("trigger_PTFX", "exp_grenade", bullet.bullet.Position.X, bullet.bullet.Position.Y, bullet.bullet.Position.Z, 0, 0, 0, 0.2)
                        End If

                        vehColided = GTA.World.GetVehicles(bullet.bullet.Position, 6) 'Get vehicles inside the light spot

                        ' Outside the GameEpisode.GTAIV episode, vehicles within 6 of the burst
                        ' are set not to explode on heavy explosive damage; in every episode the
                        ' vehicles found get petrol tank health 1000 after the explosion.
                        If Game.CurrentEpisode <> GameEpisode.GTAIV Then
                            For Each veh In vehColided
                                If Exists(veh) Then GTA.Native.Function.Call("SET_VEHICLE_EXPLODES_ON_HIGH_EXPLOSION_DAMAGE", veh, 0)
                            Next
                        End If

                        ' In bDeadEye mode the explosion sits higher for a ped lock than for other
                        ' locks, and its fourth argument is True; in normal mode it is False.
                        If bDeadEye Then
                            If Not DETarget.bPed Then
                                GTA.World.AddExplosion(bullet.bullet.Position + Vector3.WorldUp / 2, GTA.ExplosionType.Rocket, 0.5, True, True, 0.05F)
                            Else
                                GTA.World.AddExplosion(bullet.bullet.Position + Vector3.WorldUp, GTA.ExplosionType.Rocket, 0.5, True, True, 0.05F)
                            End If
                        Else
                            GTA.World.AddExplosion(bullet.bullet.Position + Vector3.WorldUp / 2, GTA.ExplosionType.Rocket, 0.5, False, True, 0.05F)
                        End If

                        'Disable col detection and make it invisible
                        GTA.Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", bullet.bullet, 0)
                        GTA.Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", bullet.bullet, plane, False, 0, 0, 0, 0, 0, 0)
                        bullet.bullet.Visible = False

                        For Each veh In vehColided
                            If Exists(veh) Then veh.PetrolTankHealth = 1000
                        Next
                    Else 'Apply force
                        If Not bDeadEye Then
                            bullet.bullet.ApplyForce(bullet.dir)
                        Else
                            ' bDeadEye shells steer toward a point jittered 2 around the lock;
                            ' once a shell is farther from its start than the lock is, timeOut is
                            ' forced to 1000 so it bursts on the next call.
                            bullet.bullet.ApplyForce(DETarget.vec.Around(2) - bullet.bullet.Position)
                            If bullet.bullet.Position.DistanceTo(bullet.initialPos) > DETarget.vec.DistanceTo(bullet.initialPos) Then bullet.timeOut = 1000
                        End If
                        GTA.Native.Function.Call("draw_corona", bullet.bullet.Position.X, bullet.bullet.Position.Y, bullet.bullet.Position.Z, 20.0, 0, 0, 255, 255, 200)
                        bullet.timeOut += intervalFix()
                    End If
                End If
            Else
                'Creating missing bullet
                Dim createBullet As New dot40mm(Player.Character.Position + Vector3.WorldUp * 2, plane)
                ' A pool entry whose object is gone is replaced in place by a new shell spawned 2
                ' units above the player and attached to the plane, keeping the pool size.
                dot40mmList(dot40mmList.IndexOf(bullet)) = createBullet

            End If
        Next

    End Sub
#End Region

    ''' <summary>
    ''' Returns every shell and the rocket to the plane, unlaunched and hidden, then clears the
    ''' lock, burst, weapon, camera and night vision state, bDeadEye and the lights; toggleONOff
    ''' calls it before starting a session.
    ''' </summary>
    Private Sub Reset()
        For Each bullet In dot40mmList
            bullet.launched = False
            bullet.timeOut = 0
            If Exists(bullet.bullet) AndAlso Exists(plane) Then
                GTA.Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", bullet.bullet, 0)
                GTA.Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", bullet.bullet, plane, False, 0, 0, 0, 0, 0, 0)
                bullet.bullet.Visible = False
            End If
        Next

        If Exists(Rocket) AndAlso Exists(plane) Then
            GTA.Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", Rocket, plane, False, 0, -10.0, 0, 0, 0, 0)
            Rocket.Metadata.launched = False
            Rocket.Visible = False
        End If

        DETarget.valid = False
        DEShoots = 0
        currWeapon = 0
        camMode = 0
        NightVisionMode = 0
        bDeadEye = False
        ClearNVLists()
    End Sub

#Region "basic 40mm dot structure"
    ''' <summary>
    ''' One pooled 40mm shell. The grenade object is hidden and attached to attachTo; failures there
    ''' are swallowed, so the object may be unattached or missing, and fire40mm replaces entries
    ''' whose object is missing. dir is the per-tick force in normal mode, initialPos the launch
    ''' point and timeOut the time in flight.
    ''' </summary>
    Private Class dot40mm
        Public bullet As GTA.Object
        Public launched As Boolean = False
        Public dir As Vector3
        Public timeOut
        Public ptfx As Integer = 0
        Public initialPos As Vector3

        Public Sub New(pos As Vector3, attachTo As GTA.Object)
            bullet = GTA.World.CreateObject("w_grenade", pos)

            Try
                bullet.Visible = False
                GTA.Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", bullet, attachTo, False, 0, 0, 0, 0, 0, 0)
            Catch
            End Try

            timeOut = 0
        End Sub
    End Class
#End Region

#Region "basic train struct used in the 105mm exp"
    ''' <summary>
    ''' Snapshot of a train car's model, position, rotation and speed, taken before a 105mm blast
    ''' deletes it, so fire105mm can rebuild it as a plain object and throw it. bCreate stays True
    ''' until that rebuild has been tried.
    ''' </summary>
    Private Class trains
        Public pos As Vector3
        Public rot As Vector3
        Public vel As Vector3
        Public m As GTA.Model
        Public train As GTA.Object 'It will be a vehicle but the internal use of this class will be an object
        Public bCreate As Boolean = True
        Public speed As Double

        Public Sub New(v As Vehicle)
            pos = v.Position
            rot = v.Rotation
            speed = v.Speed
            m = v.Model
            train = Nothing
        End Sub
    End Class
#End Region

#Region "function to fire 105mm rocket"
    ''' <summary>
    ''' Fires and flies the 105mm rocket. Called with bSet True it only arms the shot: timers, the
    ''' trail effect, camera setup for camMode and the sound. Every later call advances it: for
    ''' RocketDelay it stays on the plane, then it is detached near the camera and pushed each tick
    ''' until it touches something more than 20 from the plane or RocketExpTimeout runs out, when it
    ''' explodes, throws vehicles, peds and trains around it and returns to the plane.
    ''' </summary>
    Private Sub fire105mm(Optional bSet As Boolean = False)
        Dim tmpObj As GTA.Object
        Dim start As Vector3, vecExp As Vector3
        Dim tmpVeh As GTA.Vehicle, tmpPed As Ped
        Dim tmpModel As GTA.Model
        Dim tmpTrain As trains

        If bSet Then
            If Not bDeadEye Then
                shakeCam = 5
                shakeCamAmount = 1.5
            End If

            RocketExpTimeout = 2000
            RocketDelay = 150
            Rocket.Metadata.launched = True

            ' camMode 1 starts the rocket camera at the main camera; camMode 2 places it 35 above
            ' the aimed ground, jittered by 5, and camDelay 1500 keeps it for 150 ticks.
            If camMode = 1 Then
                camRocket.Direction = camAC130.Direction
                camRocket.Position = camAC130.Position
                camRocket.LookAt(camRocket.Position + camRocket.Direction * 300)
            ElseIf camMode = 2 Then
                camRocket.Position = (getGroundPos(camAC130.Position, camAC130.Direction, GTA.GroundType.Closest) + Vector3.WorldUp * 35).Around(5)
                camDelay = 1500
            End If

            ' Any trail left from the previous rocket is stopped first, so only one exists.
            If rocketEffect <> 0 Then GTA.Native.Function.Call("stop_ptfx", rocketEffect)
            rocketEffect = GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", _
                                                                    "weap_rocket_player", _
                                                                    Rocket, _
                                                                    0, _
                                                                    0, _
                                                                    0, _
                                                                    0, _
                                                                    0, _
                                                                    0, _
                                                                    0.4)

            GTA.Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", Rocket, 1)
            ' The direction is captured at fire time, so in normal mode later aiming does not
            ' steer the rocket.
            rocketRotation = camAC130.Direction

            If camMode = 1 OrElse camMode = 2 Then
                ' timeScript reaches 500 on the next tick, a multiple of 100, so general_tick's
                ' ten-tick checks run at once; bCancelLights hides the overlays while the other
                ' camera is in use.
                timeScript = 490
                bCancelLights = True
            End If

            If Not bDeadEye Then
                PlaySound(".\scripts\AC130Files\105mm.wav")
            Else
                PlaySound(".\scripts\AC130Files\105mm2.wav")
            End If
            Return
        End If

        If Rocket.Metadata.launched Then
            If RocketDelay <= 0 Then
                If camMode = 1 Then
                    camRocket.Position = Rocket.Position
                    If Not camRocket.isActive Then camRocket.Activate()
                ElseIf camMode = 2 Then
                    camRocket.LookAt(Rocket.Position)
                    If Not camRocket.isActive Then
                        camRocket.Activate()
                        plane.Visible = True
                    End If
                End If

                ' Flight time drops 10 per tick, so 2000 gives 200 ticks.
                RocketExpTimeout -= 10

                If ((Rocket.Position.DistanceTo(plane.Position) > 20) AndAlso GTA.Native.Function.Call(Of Boolean)("HAS_OBJECT_COLLIDED_WITH_ANYTHING", Rocket)) OrElse RocketExpTimeout <= 0 Then
                    GTA.Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", Rocket, 0)

                    start = Rocket.Position
                    ' The blast is three explosions and three effects, at the impact and at points
                    ' up to 10 around it; the effects around it keep the impact's height.
                    vecExp = start.Around(10)

                    'Second shockwave
                    GTA.Native.Function.Call("trigger_PTFX", "exp_ship_destroy", start.X, start.Y, start.Z, _
                                             0, 0, 0, _
                                             1.0)

                    GTA.Native.Function.Call("trigger_PTFX", "exp_ship_destroy", vecExp.X, vecExp.Y, start.Z, _
                                             0, 0, 0, _
                                             1.0)

                    vecExp = start.Around(10)

                    GTA.Native.Function.Call("trigger_PTFX", "exp_ship_destroy", vecExp.X, vecExp.Y, start.Z, _
                                             0, 0, 0, _
                                             1.0)

                    GTA.World.AddExplosion(start, GTA.ExplosionType.Rocket, 100, True, True, 1)
                    GTA.World.AddExplosion(start.Around(10), GTA.ExplosionType.Rocket, 100, True, True, 1)
                    GTA.World.AddExplosion(start.Around(10), GTA.ExplosionType.Rocket, 100, True, True, 1)

                    For Each tmpVeh In GTA.World.GetVehicles(start, 30)
                        If Exists(tmpVeh) Then
                            ' Only vehicles within 30 and within 3 of the blast's height are
                            ' affected. A normal vehicle is released, unfrozen and pushed with its
                            ' offset plus 3 up divided by distance/6, so at 12 units that vector
                            ' is halved; within 20 its petrol tank health drops to -1.
                            If Math.Abs(tmpVeh.Position.Z - start.Z) < 3 Then
                                tmpModel = tmpVeh.Model
                                If Not tmpModel.isTrain Then
                                    GTA.Native.Function.Call("detach_car", tmpVeh)
                                    tmpVeh.FreezePosition = False
                                    tmpVeh.ApplyForce((tmpVeh.Position - start + Vector3.WorldUp * 3) / (tmpVeh.Position.DistanceTo(start) / 6), _
                                                      Vector3.WorldUp * 4)
                                    If tmpVeh.Position.DistanceTo(start) <= 20 Then tmpVeh.PetrolTankHealth = -1
                                Else
                                    ' Trains are not pushed: each is recorded, lights are cleared
                                    ' so no night vision entry keeps it, and the vehicle is
                                    ' deleted, to be rebuilt as an object below.
                                    trainList.Add(New trains(tmpVeh))
                                    ClearNVLists()
                                    tmpVeh.Delete()
                                End If
                            End If
                        End If
                    Next

                    For Each tmpPed In GTA.World.GetPeds(start, 30)
                        If Exists(tmpPed) Then
                            ' In bDeadEye mode peds within 20 lose half their health, rounded.
                            ' Every ped within 30 is ragdolled and pushed by its offset plus 2 up
                            ' divided by distance/10, so a ped 5 away gets that vector doubled.
                            If bDeadEye AndAlso tmpPed.Position.DistanceTo(start) <= 20 Then tmpPed.Health = Math.Round(tmpPed.Health / 2)

                            tmpPed.PreventRagdoll = False
                            tmpPed.Euphoria.BodyBalance.Start(5000)
                            tmpPed.ApplyForce((tmpPed.Position - start + Vector3.WorldUp * 2) / (tmpPed.Position.DistanceTo(start) / 10))
                        End If
                    Next

                    tmpObj = Nothing

                    ' Only snapshots still marked bCreate get a new object, with the recorded
                    ' rotation.
                    For Each tmpTrain In trainList
                        If tmpTrain.bCreate Then
                            tmpObj = GTA.World.CreateObject(tmpTrain.m, tmpTrain.pos)
                            If Exists(tmpObj) Then
                                tmpTrain.train = tmpObj
                                tmpTrain.train.Rotation = tmpTrain.rot
                            End If
                        End If
                    Next

                    ' A newly built train gets its own explosion and a push; older ones are pushed
                    ' again only when within 30 of this blast. bCreate is cleared on every entry,
                    ' so each is built once.
                    For Each tmpTrain In trainList
                        If Exists(tmpTrain.train) Then
                            If tmpTrain.bCreate Then
                                GTA.World.AddExplosion(tmpTrain.train.Position, GTA.ExplosionType.Rocket, 1)
                                tmpTrain.train.ApplyForce((tmpTrain.train.Position - start + Vector3.WorldUp * 6) / (tmpTrain.train.Position.DistanceTo(start) / 6), _
                                                          Vector3.WorldUp * 4)
                            Else
                                If tmpTrain.train.Position.DistanceTo(start) < 30 Then
                                    tmpTrain.train.ApplyForce((tmpTrain.train.Position - start + Vector3.WorldUp * 6) / (tmpTrain.train.Position.DistanceTo(start) / 6), _
                                                          Vector3.WorldUp * 4)
                                End If
                            End If
                        End If
                        tmpTrain.bCreate = False
                    Next

                    ' The rocket returns to the plane for the next shot; camMode 1 hands the view
                    ' back to camAC130, while camMode 2 keeps bCancelLights until general_tick's
                    ' camDelay runs out.
                    GTA.Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", Rocket, plane, False, 0, -10.0, 0, 0, 0, 0)
                    Rocket.Metadata.launched = False
                    If camMode = 1 Then
                        camRocket.Deactivate()
                        If Not bDeadEye Then camAC130.Activate()
                    End If
                    If Not camMode = 2 Then bCancelLights = False
                    Rocket.Visible = False
                Else
                    ' Normal mode pushes along the captured direction; bDeadEye mode pushes toward
                    ' the lock and ends the flight once the rocket is farther from its launch
                    ' point than the lock is.
                    If Not bDeadEye Then
                        Rocket.ApplyForce(rocketRotation * 200)
                    Else
                        Rocket.ApplyForce(DETarget.vec - Rocket.Position) 'dive
                        If Rocket.Position.DistanceTo(rocketInitialPos) > DETarget.vec.DistanceTo(rocketInitialPos) Then RocketExpTimeout = 0
                    End If

                    ' The corona marks the rocket in every view except the onboard camera.
                    If Not camMode = 1 Then GTA.Native.Function.Call("draw_corona", Rocket.Position.X, Rocket.Position.Y, Rocket.Position.Z, 100.0, 0, 0, 255, 255, 200)
                End If
            Else
                ' RocketDelay drops 10 per tick; when it reaches zero, the rocket is detached 3
                ' units behind the camera position along the view, its launch point stored and a
                ' first push given. From then on the flight branch above runs.
                If RocketDelay > 0 Then RocketDelay -= 10

                If RocketDelay <= 0 Then
                    Rocket.Detach()
                    Rocket.Position = camAC130.Position - camAC130.Direction * 3
                    rocketInitialPos = Rocket.Position
                    Rocket.ApplyForce(rocketRotation)
                End If
            End If
        End If
    End Sub
#End Region

#Region "get ground position near the camera pos"
    ''' <summary>
    ''' Steps along dir in half-steps until within 1 unit of the ground or until the distance stops
    ''' shrinking.
    ''' </summary>
    Private Function getGroundPos(pos As Vector3, dir As Vector3, Optional pGroundType As GTA.GroundType = GTA.GroundType.Closest) As Vector3
        ' Returns the ground found at the last sample, not the stepped point. If pos is already
        ' within 1 of ground nothing is stepped; otherwise groundDist starts at 100000 so the
        ' first step always counts, and the loop ends when a step comes no closer to ground than
        ' the best so far.
        Dim ground As Vector3 = GTA.World.GetGroundPosition(pos, pGroundType)
        Dim dist As Double
        Dim groundDist As Double = 100000

        While ground.DistanceTo(pos) > 1
            pos += dir / 2
            ground = GTA.World.GetGroundPosition(pos, pGroundType)
            dist = ground.DistanceTo(pos)

            If dist < groundDist Then 'get the nearest point
                groundDist = dist
            Else
                Exit While
            End If
        End While

        Return ground
    End Function
#End Region

#Region "auxiliary function to related with the support for custom resolutions"
    ''' <summary>
    ''' Scales a sprite placed on the 1664 by 1012 layout. With square False the height is w times
    ''' height_coef, and h is not used.
    ''' </summary>
    Private Sub drawSpriteAux(e As GTA.GraphicsEventArgs, tex As GTA.Texture, x As Double, y As Double, w As Double, h As Double, rot As Double, col As Color, Optional square As Boolean = False)
        'DrawSprite(tex As GTA.Texture, x As Single, y As Single, w As Single, h As Single, rot As Single, col As System.Drawing.Color)
        If square Then
            e.Graphics.DrawSprite(tex, x * width_coef, y * height_coef, w * width_coef, h * height_coef, rot, col)
        Else
            e.Graphics.DrawSprite(tex, x * width_coef, y * height_coef, w * width_coef, w * height_coef, rot, col)
        End If
    End Sub

    ''' <summary>
    ''' Scales a rectangle the same way as drawSpriteAux.
    ''' </summary>
    Private Sub drawRectangleAux(e As GTA.GraphicsEventArgs, x As Double, y As Double, w As Double, h As Double, col As Color)
        'DrawRectangle(x As Single, y As Single, w As Single, h As Single, col As Color)
        e.Graphics.DrawRectangle(x * width_coef, y * height_coef, w * width_coef, h * height_coef, col)
    End Sub
#End Region

#Region "draw our plane HUD"

    ''' <summary>
    ''' Draws the HUD each frame. In normal mode it shows the weapon crosshair sprite and a
    ''' one-frame trace after a 20mm shot, then, unless bCancelLights returns early, a centre dot
    ''' and the night vision tint; in bDeadEye mode the aim sprite shows while aiming. Weapon icons
    ''' are drawn grey with the current one white. If textures are off, drawing fails or bCrosshair
    ''' is off, a rectangle crosshair and a list of weapon keys are drawn after the Try.
    ''' </summary>
    Private Sub GraphicsEventHandler(sender As Object, e As GTA.GraphicsEventArgs) Handles MyBase.PerFrameDrawing
        Try

            bErroDraw = False
            If bInAC130 Then
                If Not bDeadEye Then
                    If Not bDisableTextures Then
                        If currWeapon = 0 Then
                            ' And binds tighter than Or: the 105mm crosshair always shows in
                            ' camMode 0, and in other modes only while no rocket flies and
                            ' camDelay has run out.
                            If camMode = 0 Or (camMode <> 0 And Not Rocket.Metadata.launched) And camDelay <= 0 Then drawSpriteAux(e, texCr105, 840, 525, 874, 576, 0, Color.White, True)
                        ElseIf currWeapon = 1 Then
                            drawSpriteAux(e, texCr40, 840, 525, 874, 576, 0, Color.White, True)
                        Else
                            drawSpriteAux(e, texCr20, 840, 525, 874, 576, 0, Color.White, True)
                        End If
                    End If

                    If Not bDisableTextures AndAlso bDraw20mmTrace Then
                        drawSpriteAux(e, tex20mmTrace, 840, 525, 1680, 1050, 0, Color.White, False)
                        ' Clearing the flag shows the trace for a single frame each time it is
                        ' set.
                        bDraw20mmTrace = False
                    End If

                    ' Return leaves the whole handler, so the fallback crosshair below is skipped
                    ' too.
                    If bCancelLights Then Return

                    drawRectangleAux(e, 840, 525, 5, 5, Color.FromArgb(150, 255, 0, 0)) 'Red spot for the camera center
                    ' 1 = Military
                    ' 2 = thermal
                    If NightVisionMode = 1 Then
                        drawRectangleAux(e, 840, 525, 1680, 1050, Color.FromArgb(80, 0, 255, 0))
                    ElseIf NightVisionMode = 2 Then
                        drawRectangleAux(e, 840, 525, 1680, 1050, Color.FromArgb(100, 50, 50, 50))
                    End If
                Else ' If bDeadEye is active and aiming then Draw the DeadEye HUD
                    If Game.isGameKeyPressed(GameKey.Aim) OrElse (xControl.IsConnected AndAlso xControl.IsButtonDown(Buttons.LeftTrigger)) Then
                        If Not bDisableTextures AndAlso Player.Character.isAlive Then drawSpriteAux(e, texDEAim, 840, 525, 1680, 1050, 0, Color.White, True)
                    End If
                End If
                If Not bDeadEye OrElse (bDeadEye AndAlso (Game.isGameKeyPressed(GameKey.Aim) OrElse (xControl.IsConnected AndAlso xControl.IsButtonDown(Buttons.LeftTrigger)))) Then
                    'Draw 105mm 40mm 20mm
                    drawSpriteAux(e, tex105, 70, 680, 113, 49, 0, Color.DarkGray, True)
                    drawSpriteAux(e, tex40, 70, 730, 113, 49, 0, Color.DarkGray, True)
                    drawSpriteAux(e, tex20, 70, 780, 113, 49, 0, Color.DarkGray, True)

                    If currWeapon = 0 AndAlso (camMode = 0 Or (camMode <> 0 And Not Rocket.Metadata.launched) And camDelay <= 0) Then drawSpriteAux(e, tex105, 70, 680, 113, 49, 0, Color.White, True)
                    If currWeapon = 1 Then drawSpriteAux(e, tex40, 70, 730, 113, 49, 0, Color.White, True)
                    If currWeapon = 2 Then drawSpriteAux(e, tex20, 70, 780, 113, 49, 0, Color.White, True)
                End If
            End If
        Catch
            ' Any exception while drawing sets bErroDraw, which turns on the rectangle fallback
            ' below in the same frame.
            bErroDraw = True
        End Try

        If bInAC130 AndAlso (bDisableTextures OrElse bErroDraw OrElse Not bCrosshair) Then
            If Not bDeadEye OrElse (bDeadEye AndAlso Game.isKeyPressed(Keys.RButton)) Then
                'crosshair
                drawRectangleAux(e, 1664 / 2, 1012 / 2, 5, 5, Color.FromArgb(150, 255, 0, 0)) 'Red spot for the camera center
            End If

            ' AndAlso binds tighter than OrElse: the box crosshair is for the 105mm in normal
            ' mode, or bDeadEye mode while the right button is held. Its positions are fractions
            ' of the layout size: 1012 / 2.5 ≈ 405 and 1012 / 1.67 ≈ 606 sit about 100 above and
            ' below the centre at 506.
            If Not bDeadEye AndAlso currWeapon = 0 OrElse (bDeadEye AndAlso Game.isKeyPressed(Keys.RButton)) Then
                drawRectangleAux(e, 1664 / 2, 1012 / 2.5, 300, 2, Color.FromArgb(100, 255, 255, 255))
                drawRectangleAux(e, 1664 / 2, 1012 / 1.67, 300, 2, Color.FromArgb(100, 255, 255, 255))
                drawRectangleAux(e, 1664 / 1.699, 1012 / 2, 2, 200, Color.FromArgb(100, 255, 255, 255))
                drawRectangleAux(e, 1664 / 2.44, 1012 / 2, 2, 200, Color.FromArgb(100, 255, 255, 255))

                drawRectangleAux(e, 1664 / 2.64, 1012 / 2, 100, 2, Color.FromArgb(100, 255, 255, 255))
                drawRectangleAux(e, 1664 / 1.615, 1012 / 2, 100, 2, Color.FromArgb(100, 255, 255, 255))

                drawRectangleAux(e, 1664 / 2, 1012 / 2.85, 2, 100, Color.FromArgb(100, 255, 255, 255))
                drawRectangleAux(e, 1664 / 2, 1012 / 1.541, 2, 100, Color.FromArgb(100, 255, 255, 255))
            ElseIf Not bDeadEye AndAlso currWeapon = 1 Then
                drawRectangleAux(e, 1664 / 2, 1012 / 2, 400, 2, Color.FromArgb(75, 255, 255, 255))
                drawRectangleAux(e, 1664 / 2, 1012 / 2, 2, 250, Color.FromArgb(75, 255, 255, 255))
            ElseIf Not bDeadEye AndAlso currWeapon = 2 Then
                drawRectangleAux(e, 1664 / 2.35, 1012 / 2, 200, 2, Color.FromArgb(75, 255, 255, 255))
                drawRectangleAux(e, 1664 / 1.74, 1012 / 2, 200, 2, Color.FromArgb(75, 255, 255, 255))
                drawRectangleAux(e, 1664 / 2, 1012 / 1.73, 2, 125, Color.FromArgb(75, 255, 255, 255))
            End If

            If currWeapon = 0 Then
                ' Text positions use myHeight directly, without the layout scaling. At 1080 high
                ' the lines sit near 771, 745 and 720, so 20mm is on top; the current weapon is
                ' drawn without a colour argument and the others grey.
                e.Graphics.DrawText(hkSwTo105mm.ToString() & " - 105mm", 15, myHeight / 1.4)
                e.Graphics.DrawText(hkSwTo40mm.ToString() & " - 40mm", 15, myHeight / 1.45, Color.Gray)
                e.Graphics.DrawText(hkSwTo20mm.ToString() & " - 20mm", 15, myHeight / 1.5, Color.Gray)
            ElseIf currWeapon = 1 Then
                e.Graphics.DrawText(hkSwTo105mm.ToString() & " - 105mm", 15, myHeight / 1.4, Color.Gray)
                e.Graphics.DrawText(hkSwTo40mm.ToString() & " - 40mm", 15, myHeight / 1.45)
                e.Graphics.DrawText(hkSwTo20mm.ToString() & " - 20mm", 15, myHeight / 1.5, Color.Gray)
            ElseIf currWeapon = 2 Then
                e.Graphics.DrawText(hkSwTo105mm.ToString() & " - 105mm", 15, myHeight / 1.4, Color.Gray)
                e.Graphics.DrawText(hkSwTo40mm.ToString() & " - 40mm", 15, myHeight / 1.45, Color.Gray)
                e.Graphics.DrawText(hkSwTo20mm.ToString() & " - 20mm", 15, myHeight / 1.5)
            End If

            If bDeadEye AndAlso DETarget.valid Then
                e.Graphics.DrawText("Locked", 15, myHeight / 1.3)
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Scales per-tick countdowns to follow time rather than ticks: it is 10 at 30 FPS, 5 at 60 FPS
    ''' and 20 at 15 FPS.
    ''' </summary>
    Public Shared Function intervalFix()
        Return 10 * (30 / Game.FPS)
    End Function

    ''' <summary>
    ''' Each call builds a SoundPlayer, loads the file synchronously and starts playback, and Play
    ''' returns at once. A missing or unreadable file is ignored.
    ''' </summary>
    Private Sub PlaySound(sFile As String)
        Try
            Dim wav As New SoundPlayer()
            wav.SoundLocation = sFile
            wav.Load()
            wav.Play()
        Catch


        End Try

    End Sub
End Class
