Imports System.IO
Imports System.Windows.Forms
Imports GTA

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts AC130 the way the host does, in a fresh world, and reads what the stand-in logged.</summary>
Module Helpers
    ''' <summary>A new script with these settings, ticked ten times so that it has loaded.</summary>
    Function Load(Optional ini As String = Nothing, Optional withArt As Boolean = True) As AC130
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        If Not withArt Then Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ac130-no-art")).FullName
        Directory.CreateDirectory("Scripts")
        File.Delete("Scripts/AC130.ini")
        If ini IsNot Nothing Then File.WriteAllText("Scripts/AC130.ini", ini)
        Host.Reset()
        Dim script As New AC130()
        Ticks(script, 10)
        Return script
    End Function

    Sub Ticks(script As AC130, n As Integer)
        For i = 1 To n
            Host.Tick(script)
        Next
    End Sub

    ''' <summary>Calls the gunship (F7, or F8 for DeadEye) and ticks once.</summary>
    Sub CallIn(script As AC130, Optional key As Keys = Keys.F7)
        Host.Press(script, key)
        Host.Tick(script)
    End Sub

    ''' <summary>How many draws of the last frame start with this text.</summary>
    Function Drawn(start As String) As Integer
        Return Host.Frame.Where(Function(l) l.StartsWith(start)).Count()
    End Function

    ''' <summary>How often the log holds a line that starts with this text.</summary>
    Function Logged(start As String) As Integer
        Return Host.Log.Where(Function(l) l.StartsWith(start)).Count()
    End Function

    ''' <summary>The first object of the script's with this model.</summary>
    Function Obj(model As String) As GTA.Object
        Return Host.Entities.OfType(Of GTA.Object)().First(Function(o) o.Model.Name = model)
    End Function

    ''' <summary>The numbers passed to the last logged call of this native.</summary>
    Function Args(native As String) As Single()
        Dim line = Host.Log.Last(Function(l) l.StartsWith("native: " & native & "("))
        Return line.Substring(line.IndexOf("(") + 1).TrimEnd(")"c).Split(","c).Select(Function(a) Single.Parse(a, Globalization.CultureInfo.InvariantCulture)).ToArray()
    End Function

    ''' <summary>Where a ray from this point along this direction meets the ground.</summary>
    Function GroundHit(from As Vector3, direction As Vector3) As Vector3
        Return from + direction * (from.Z / -direction.Z)
    End Function
End Module
