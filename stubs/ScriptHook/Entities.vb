' Stand-in for the game's script hook: not the game's library. The entities of the flat world:
' they only keep their state; the host (Host.vb) moves them.
Imports System.Dynamic

Namespace GTA
    ''' <summary>What peds, vehicles and objects share. = and &lt;&gt; compare handles.</summary>
    Public MustInherit Class Entity
        Public ReadOnly Handle As Integer
        Public Position As Vector3
        Public Rotation As Vector3
        Public Velocity As Vector3
        Public Visible As Boolean = True
        Public Health As Integer
        Public Collision As Boolean = True
        Public ReadOnly Metadata As Object = New MetadataBag()
        Public Deleted As Boolean
        Public AttachedTo As Entity
        Public AttachOffset As Vector3
        Private frozen As Boolean

        Protected Sub New(pos As Vector3, health As Integer)
            Host.lastHandle += 1
            Handle = Host.lastHandle
            Position = pos
            Me.Health = health
            Host.Entities.Add(Me)
        End Sub

        Public Property Heading As Single
            Get
                Return Rotation.Z
            End Get
            Set(value As Single)
                Rotation.Z = value
            End Set
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                Return GetOffsetPosition(New Vector3(0, 1, 0)) - Position
            End Get
        End Property

        ''' <summary>A frozen entity keeps still: freezing stops it.</summary>
        Public Property FreezePosition As Boolean
            Get
                Return frozen
            End Get
            Set(value As Boolean)
                frozen = value
                If value Then Velocity = Vector3.Zero
            End Set
        End Property

        Public Function GetOffsetPosition(offset As Vector3) As Vector3
            Return Position + Vector3.Rotate(offset, Rotation)
        End Function

        Public Sub ApplyForce(force As Vector3, Optional rotation As Vector3 = Nothing)
            ' The stub adds the force straight to Velocity and never reads the rotation argument,
            ' so nothing spins; in the game the force goes to its physics and can turn the entity.
            Velocity += force
        End Sub

        Public Sub Detach()
            AttachedTo = Nothing
        End Sub

        Public Sub Delete()
            Deleted = True
            Host.Entities.Remove(Me)
        End Sub

        Public Overrides Function ToString() As String
            Return Me.GetType().Name & "#" & Handle
        End Function

        Public Shared Operator =(a As Entity, b As Entity) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.Handle = b.Handle
        End Operator
        Public Shared Operator <>(a As Entity, b As Entity) As Boolean
            Return Not a = b
        End Operator
    End Class

    ''' <summary>Late-bound bag: a member never set reads as Nothing.</summary>
    Public Class MetadataBag
        Inherits DynamicObject
        Private ReadOnly values As New Dictionary(Of String, Object)

        Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
            values.TryGetValue(binder.Name, result)
            Return True
        End Function

        Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean
            values(binder.Name) = value
            Return True
        End Function
    End Class

    Public Class [Object]
        Inherits Entity
        Public ReadOnly Model As Model
        Public RecordsCollisions As Boolean

        Friend Sub New(model As Model, pos As Vector3)
            MyBase.New(pos, 1000)
            Me.Model = model
        End Sub
    End Class

    Public Class Ped
        Inherits Entity
        Public CurrentVehicle As Vehicle
        Public PreventRagdoll As Boolean = True
        Public WantedByPolice As Boolean
        Public Proofs As Boolean()
        Public ReadOnly Task As New PedTasks(Me)
        Public ReadOnly Euphoria As New PedEuphoria(Me)
        Public ReadOnly Weapons As New WeaponCollection(Me)

        Public Sub New(pos As Vector3, Optional health As Integer = 100)
            MyBase.New(pos, health)
            MakeProofTo(False, False, False, False, False)
        End Sub

        Public ReadOnly Property isAlive As Boolean
            Get
                Return Health > 0
            End Get
        End Property

        Public Sub MakeProofTo(bullets As Boolean, fire As Boolean, explosions As Boolean, falls As Boolean, melee As Boolean)
            Proofs = {bullets, fire, explosions, falls, melee}
        End Sub

        Public Function GetBonePosition(bone As Bone) As Vector3
            ' Every bone gives the same point in this stub, 0.7 above Position, where the game
            ' gives the named bone's own place; a ped at (0, 0, 1) has its head, and any other
            ' bone, at (0, 0, 1.7).
            Return Position + Vector3.WorldUp * 0.7F
        End Function
    End Class

    Public Class PedTasks
        Private ReadOnly ped As Ped
        Friend Sub New(ped As Ped)
            Me.ped = ped
        End Sub
        Public Sub ClearAll()
            Host.Write("task: " & ped.ToString() & " clears all")
        End Sub
        Public Sub FleeFromChar(fromPed As Ped, always As Boolean)
            ' Both tasks only log a line here and the always flag is ignored, while in the game
            ' the ped really stops its tasks or runs away.
            Host.Write("task: " & ped.ToString() & " flees from " & fromPed.ToString())
        End Sub
    End Class

    Public Class PedEuphoria
        Public ReadOnly BodyBalance As EuphoriaMove
        Friend Sub New(ped As Ped)
            BodyBalance = New EuphoriaMove(ped, "body balance")
        End Sub
    End Class

    Public Class EuphoriaMove
        Private ReadOnly ped As Ped, name As String
        Friend Sub New(ped As Ped, name As String)
            Me.ped = ped
            Me.name = name
        End Sub
        Public Sub Start(duration As Integer)
            Host.Write("euphoria: " & ped.ToString() & " " & name & " for " & duration)
        End Sub
    End Class

    Public Class WeaponCollection
        Private ReadOnly ped As Ped
        Friend Sub New(ped As Ped)
            Me.ped = ped
        End Sub
        Public Function inSlot(slot As WeaponSlot) As Weapon
            Return New Weapon(ped, slot)
        End Function
    End Class

    Public Class Weapon
        Private ReadOnly ped As Ped, slot As WeaponSlot
        Friend Sub New(ped As Ped, slot As WeaponSlot)
            Me.ped = ped
            Me.slot = slot
        End Sub
        Public Sub [Select]()
            ' Selecting only logs here; the ped's weapon in hand does not change as it would in
            ' the game.
            Host.Write("weapon: " & ped.ToString() & " selects " & slot.ToString())
        End Sub
    End Class

    Public Class Vehicle
        Inherits Entity
        Public ReadOnly Model As Model
        Public PetrolTankHealth As Single = 1000

        Public Sub New(model As Model, pos As Vector3)
            MyBase.New(pos, 1000)
            Me.Model = model
        End Sub

        ''' <summary>The stand-in has no view to leave: every vehicle counts as on screen.</summary>
        Public ReadOnly Property isOnScreen As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Speed As Single
            Get
                Return Velocity.Length
            End Get
        End Property
    End Class

    ''' <summary>A model by name. The stand-in knows the vehicle models "car", "heli" and "train".</summary>
    Public Class Model
        Public ReadOnly Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Shared Widening Operator CType(name As String) As Model
            Return New Model(name)
        End Operator

        Public ReadOnly Property isHelicopter As Boolean
            Get
                Return Name = "heli"
            End Get
        End Property

        Public ReadOnly Property isTrain As Boolean
            Get
                Return Name = "train"
            End Get
        End Property

        ''' <summary>Width, length and height.</summary>
        Public Function GetDimensions() As Vector3
            ' Sizes come from fixed numbers per name in this stub, where the game measures the
            ' model itself; any name but heli or train gets the car's 2.2 by 4.5 by 1.5.
            If isHelicopter Then Return New Vector3(12, 13, 4)
            If isTrain Then Return New Vector3(3, 20, 4.5F)
            Return New Vector3(2.2F, 4.5F, 1.5F)
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class Player
        Public ReadOnly Character As New Ped(New Vector3(0, 0, 1), 200)
        Public CanControlCharacter As Boolean = True
        Public WantedLevel As Integer

        Public Overrides Function ToString() As String
            Return "Player"
        End Function
    End Class

    ''' <summary>
    ''' A script camera. Each one is activated and deactivated by itself; the one shown, the
    ''' game's current camera, is the one activated last among those still active.
    ''' </summary>
    Public Class Camera
        Private dir As New Vector3(0, 1, 0)
        Public Position As Vector3
        Public FOV As Single = 50

        Public Property Direction As Vector3
            Get
                Return dir
            End Get
            Set(value As Vector3)
                dir = value.Normalized()
            End Set
        End Property

        Public ReadOnly Property Rotation As Vector3
            Get
                Return dir.ToRotation()
            End Get
        End Property

        Public ReadOnly Property Heading As Single
            Get
                Return Rotation.Z
            End Get
        End Property

        Public Sub LookAt(target As Vector3)
            Direction = target - Position
        End Sub

        Public ReadOnly Property isActive As Boolean
            Get
                Return Host.ActiveCameras.Contains(Me)
            End Get
        End Property

        Public Sub Activate()
            Host.ActiveCameras.Remove(Me)
            Host.ActiveCameras.Add(Me)
        End Sub

        Public Sub Deactivate()
            Host.ActiveCameras.Remove(Me)
        End Sub
    End Class

    Public Class Light
        Public Intensity As Single
        Public Position As Vector3
        Public Enabled As Boolean

        Public Sub New(color As System.Drawing.Color, range As Single, intensity As Single)
            ' Color and range are not kept and no light is shown, unlike the game, where they set
            ' the light's colour and reach.
            Me.Intensity = intensity
            Host.Lights.Add(Me)
        End Sub

        Public Sub Disable()
            Enabled = False
            Host.Lights.Remove(Me)
        End Sub
    End Class
End Namespace
