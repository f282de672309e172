' Keeps user preferences as indented JSON in settings.json, in a BradeZo folder under the roaming
' application data folder, using Newtonsoft.Json. Property initializers supply the defaults, and
' keys missing from the file keep those defaults after deserialization. Load and Save swallow
' every exception. A missing, unreadable or malformed file yields a fresh default instance, and a
' failed save leaves no trace for the caller.
Imports System.IO
Imports Newtonsoft.Json

Namespace Utils.IO
''' <summary>
''' Persists application-level user preferences to a local settings.json file.
''' </summary>
Public Class AppSettings
    ''' <summary>
    ''' The named parameter sets below are stored as elements of the matching preset lists further
    ''' down.
    ''' </summary>
    Public Class SpherePreset
        Public Property Name As String
        Public Property Radius As Double
    End Class

    Public Class BoxPreset
        Public Property Name As String
        Public Property SizeX As Double
        Public Property SizeY As Double
        Public Property SizeZ As Double
    End Class

    Public Class CylinderPreset
        Public Property Name As String
        Public Property Radius As Double
        Public Property Height As Double
    End Class

    Public Property RecentFiles As New List(Of String)
    Public Property SpherePresets As New List(Of SpherePreset)
    Public Property BoxPresets As New List(Of BoxPreset)
    Public Property CylinderPresets As New List(Of CylinderPreset)
    Public Property PreviewScale As Double = 0.25
    Public Property RaymarchMaxSteps As Integer = 128
    Public Property CameraFov As Double = 60.0
    Public Property CameraPosX As Double = 0.0
    Public Property CameraPosY As Double = 1.5
    Public Property CameraPosZ As Double = -5.0
    Public Property CameraTargetX As Double = 0.0
    Public Property CameraTargetY As Double = 0.0
    Public Property CameraTargetZ As Double = 0.0
    Public Property UseGpuRenderer As Boolean = True
    Public Property ShowGizmos As Boolean = True

    Public Shared Function Load() As AppSettings
        Try
            Dim settingsPath = GetSettingsPath()
            If File.Exists(settingsPath) Then
                Dim json = File.ReadAllText(settingsPath)
                Dim settings = JsonConvert.DeserializeObject(Of AppSettings)(json)
                ' A file holding just the JSON literal null deserializes to Nothing. That case
                ' falls through to a default instance.
                If settings IsNot Nothing Then Return settings
            End If
        Catch
        End Try
        Return New AppSettings()
    End Function

    Public Shared Sub Save(settings As AppSettings)
        Try
            Dim settingsPath = GetSettingsPath()
            Dim dir = Path.GetDirectoryName(settingsPath)
            ' Creating the folder first lets the very first save succeed, because WriteAllText
            ' throws when the target directory is missing.
            If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then
                Directory.CreateDirectory(dir)
            End If

            Dim json = JsonConvert.SerializeObject(settings, Formatting.Indented)
            ' WriteAllText replaces any existing settings file in full, rather than merging with
            ' it.
            File.WriteAllText(settingsPath, json)
        Catch
        End Try
    End Sub

    Private Shared Function GetSettingsPath() As String
        Return Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BradeZo"), "settings.json")
    End Function
End Class
End Namespace
