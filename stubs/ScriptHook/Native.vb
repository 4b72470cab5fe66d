' Stand-in for the game's script hook: not the game's library. Every native call is logged with its
' arguments; the few whose effect or answer the script reads act on the stand-in's world.
Imports System.Globalization

Namespace GTA.Native
    Public Class Parameter
        Public ReadOnly Value As Object

        Private Sub New(value As Object)
            Me.Value = value
        End Sub

        Public Shared Widening Operator CType(value As Integer) As Parameter
            Return New Parameter(value)
        End Operator
        Public Shared Widening Operator CType(value As Single) As Parameter
            Return New Parameter(value)
        End Operator
        Public Shared Widening Operator CType(value As Double) As Parameter
            Return New Parameter(value)
        End Operator
        Public Shared Widening Operator CType(value As Boolean) As Parameter
            Return New Parameter(value)
        End Operator
        Public Shared Widening Operator CType(value As String) As Parameter
            Return New Parameter(value)
        End Operator
        Public Shared Widening Operator CType(value As Entity) As Parameter
            Return New Parameter(value)
        End Operator
        Public Shared Widening Operator CType(value As Player) As Parameter
            Return New Parameter(value)
        End Operator

        Public Overrides Function ToString() As String
            If TypeOf Value Is String Then Return """" & CStr(Value) & """"
            Return Convert.ToString(Value, CultureInfo.InvariantCulture)
        End Function
    End Class

    Public NotInheritable Class [Function]
        Private Shared lastEffect As Integer

        Public Shared Sub [Call](name As String, ParamArray args As Parameter())
            Run(name, args)
        End Sub

        Public Shared Function [Call](Of T)(name As String, ParamArray args As Parameter()) As T
            Dim result = Run(name, args)
            If result Is Nothing Then Return Nothing
            Return CType(result, T)
        End Function

        Private Shared Function Run(name As String, args As Parameter()) As Object
            Host.Write("native: " & name & "(" & String.Join(", ", args.Select(Function(a) a.ToString())) & ")")
            Dim v = args.Select(Function(a) a.Value).ToArray()
            Select Case name.ToUpperInvariant()
                Case "PRINT_STRING_WITH_LITERAL_STRING_NOW"
                    Host.Write("message: " & CStr(v(1)))
                Case "ALTER_WANTED_LEVEL"
                    Host.Player.WantedLevel = CInt(v(1))
                Case "ALTER_WANTED_LEVEL_NO_DROP"
                    Host.Player.WantedLevel = Math.Max(Host.Player.WantedLevel, CInt(v(1)))
                Case "IS_WANTED_LEVEL_GREATER"
                    Return Host.Player.WantedLevel > CInt(v(1))
                Case "IS_PLAYER_BEING_ARRESTED"
                    Return Host.Arrested
                Case "SET_OBJECT_RECORDS_COLLISIONS"
                    DirectCast(v(0), [Object]).RecordsCollisions = CBool(v(1))
                Case "HAS_OBJECT_COLLIDED_WITH_ANYTHING"
                    Dim o = DirectCast(v(0), [Object])
                    ' Only reaching the ground (Z at or below 0) counts as a collision in this
                    ' stub; the game also reports hits on other objects, peds and vehicles.
                    Return o.RecordsCollisions AndAlso o.Position.Z <= 0
                Case "ATTACH_OBJECT_TO_OBJECT"
                    Dim o = DirectCast(v(0), Entity)
                    o.AttachedTo = DirectCast(v(1), Entity)
                    o.AttachOffset = New Vector3(CSng(v(3)), CSng(v(4)), CSng(v(5)))
                    o.Velocity = Vector3.Zero
                    o.Position = o.AttachedTo.GetOffsetPosition(o.AttachOffset)
                Case "SET_TIMECYCLE_MODIFIER"
                    Host.TimeCycleModifier = CStr(v(0))
                Case "CLEAR_TIMECYCLE_MODIFIER"
                    Host.TimeCycleModifier = ""
                Case "START_PTFX_ON_OBJ"
                    lastEffect += 1
                    Return lastEffect
                Case "SET_CHAR_COLLISION", "SET_OBJECT_COLLISION"
                    DirectCast(v(0), Entity).Collision = CBool(v(1))
            End Select
            Return Nothing
        End Function
    End Class
End Namespace
