' Stand-in for the game's script hook: not the game's library. The base class of a script, its
' settings file and what it draws with. The host raises the events through the Raise calls.
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms

Namespace GTA
    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As Keys
        Public Sub New(key As Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As New Graphics()
    End Class

    Public Class Script
        ''' <summary>
        ''' Never read by this stub: the host raises Tick once per host tick whatever Interval says,
        ''' while the game waits about Interval milliseconds between ticks.
        ''' </summary>
        Public Interval As Integer
        Public ReadOnly Settings As SettingsFile

        Public Event Tick As EventHandler
        Public Event KeyDown(sender As Object, e As KeyEventArgs)
        Public Event KeyUp(sender As Object, e As KeyEventArgs)
        Public Event PerFrameDrawing(sender As Object, e As GraphicsEventArgs)

        Public Sub New()
            Settings = New SettingsFile(Path.Combine("Scripts", Me.GetType().Name & ".ini"))
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return Host.Player
            End Get
        End Property

        ''' <summary>The game would run on meanwhile; the stand-in's time only moves by the host's ticks.</summary>
        Public Sub Wait(ms As Integer)
        End Sub

        ''' <summary>False for Nothing and for a deleted entity.</summary>
        Public Shared Function Exists(o As Object) As Boolean
            If o Is Nothing Then Return False
            If TypeOf o Is Entity Then Return Not DirectCast(o, Entity).Deleted
            Return True
        End Function

        Public Sub RaiseTick()
            Run(Sub() RaiseEvent Tick(Me, EventArgs.Empty))
        End Sub

        Public Sub RaiseKeyDown(key As Keys)
            Run(Sub() RaiseEvent KeyDown(Me, New KeyEventArgs(key)))
        End Sub

        Public Sub RaiseKeyUp(key As Keys)
            Run(Sub() RaiseEvent KeyUp(Me, New KeyEventArgs(key)))
        End Sub

        Public Sub RaisePerFrameDrawing(e As GraphicsEventArgs)
            Run(Sub() RaiseEvent PerFrameDrawing(Me, e))
        End Sub

        ''' <summary>An exception that leaves the script is printed, and the host goes on.</summary>
        Private Sub Run(raise As Action)
            Try
                raise()
            Catch ex As Exception
                Host.Write("error: " & ex.GetType().Name & ": " & ex.Message)
            End Try
        End Sub
    End Class

    ''' <summary>One INI file; section and entry names without regard to case.</summary>
    Public Class SettingsFile
        Private ReadOnly file As String
        Private ReadOnly sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Public Sub New(file As String)
            Me.file = Path.GetFullPath(file)
            If Not IO.File.Exists(Me.file) Then Return
            Dim section = ""
            For Each raw In IO.File.ReadAllLines(Me.file)
                Dim line = raw.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2).Trim()
                ElseIf line.Contains("=") AndAlso Not line.StartsWith(";") Then
                    SetValue(line.Substring(0, line.IndexOf("=")).Trim(), section, line.Substring(line.IndexOf("=") + 1).Trim())
                End If
            Next
        End Sub

        Public Function GetValueString(name As String, section As String, defaultValue As String) As String
            Dim entries As Dictionary(Of String, String) = Nothing, value As String = Nothing
            If sections.TryGetValue(section, entries) AndAlso entries.TryGetValue(name, value) Then Return value
            Return defaultValue
        End Function

        ''' <summary>Reads a key's name or number; the default when missing or unreadable.</summary>
        Public Function GetValueKey(name As String, section As String, defaultValue As Keys) As Keys
            Dim text = GetValueString(name, section, Nothing), key As Keys
            If text IsNot Nothing AndAlso [Enum].TryParse(text, True, key) Then Return key
            Return defaultValue
        End Function

        Public Sub SetValue(name As String, section As String, value As Object)
            If Not sections.ContainsKey(section) Then sections(section) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            sections(section)(name) = Convert.ToString(value, CultureInfo.InvariantCulture)
        End Sub

        Public Sub Save()
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            Dim lines As New List(Of String)
            For Each section In sections
                lines.Add("[" & section.Key & "]")
                lines.AddRange(section.Value.Select(Function(entry) entry.Key & "=" & entry.Value))
            Next
            IO.File.WriteAllLines(file, lines)
        End Sub
    End Class

    ''' <summary>A texture from a file's bytes, numbered in the order made.</summary>
    Public Class Texture
        Public ReadOnly Number As Integer

        Public Sub New(data As Byte())
            ' The bytes are never read; a texture here is only a number, where the game decodes
            ' the image data.
            Host.lastTexture += 1
            Number = Host.lastTexture
        End Sub

        Public Overrides Function ToString() As String
            Return "texture#" & Number
        End Function
    End Class

    ''' <summary>Records the frame's draws in Host.Frame.</summary>
    Public Class Graphics
        Public Sub DrawSprite(texture As Texture, x As Single, y As Single, width As Single, height As Single, rotation As Single, color As Color)
            If texture Is Nothing Then Throw New ArgumentNullException(NameOf(texture))
            ' The rotation argument is not recorded, so a turned sprite logs the same as an
            ' unturned one, where the game draws it rotated.
            Record("sprite " & texture.ToString(), x, y, width, height, color)
        End Sub

        Public Sub DrawRectangle(x As Single, y As Single, width As Single, height As Single, color As Color)
            Record("rectangle", x, y, width, height, color)
        End Sub

        Public Sub DrawText(text As String, x As Single, y As Single)
            DrawText(text, x, y, Color.White)
        End Sub

        Public Sub DrawText(text As String, x As Single, y As Single, color As Color)
            Host.Frame.Add(String.Format(CultureInfo.InvariantCulture, "text ""{0}"" at {1:0.#} {2:0.#} {3}", text, x, y, color.Name))
        End Sub

        Private Sub Record(what As String, x As Single, y As Single, width As Single, height As Single, color As Color)
            Host.Frame.Add(String.Format(CultureInfo.InvariantCulture, "{0} at {1:0.#} {2:0.#} size {3:0.#} {4:0.#} {5}", what, x, y, width, height, color.Name))
        End Sub
    End Class
End Namespace
