Imports System.Xml.Serialization

''' <summary>
''' Serialised with XmlSerializer, which needs this public class and its public parameterless
''' constructor.
''' </summary>
Public Class SettingsContainer

    Private Const APPDATA_FOLDER_NAME As String = "Valtatia Pty Ltd/RM5800 Scale Proxy"

    Public Sub New()



    End Sub

    ''' <summary>
    ''' These defaults are used when no settings file can be read.
    ''' </summary>
    Public Property OutputComPort As String = String.Empty

    Public Property OutputFormat As OutputFormat = OutputFormat.Standard

    Public Property Enabled As Boolean = False

    ''' <summary>
    ''' Saves settings to disk.
    ''' </summary>
    Public Sub SaveSettings()

        ' Open settings file.
        Dim settingsFileInfo As New IO.FileInfo(SettingsFile)
        ' FileMode.Create below truncates any existing file.
        If Not settingsFileInfo.Directory.Exists Then settingsFileInfo.Directory.Create()

        ' Serialise settings to file.
        Using fs As New IO.FileStream(settingsFileInfo.FullName, IO.FileMode.Create)

            Dim serializer As New XmlSerializer(GetType(SettingsContainer))
            serializer.Serialize(fs, Me)
            fs.Flush()
            ' The copy below runs only after serialising succeeded, so the backup always holds a
            ' completely written file.
            fs.Close()

        End Using

        ' Back up settings file.
        IO.File.Copy(SettingsFile, SettingsBackupFile, True)

    End Sub

    ''' <summary>
    ''' Loads settings from disk.
    ''' </summary>
    Public Shared Function LoadSettings() As SettingsContainer

        ' Directory creation is outside the Try, so a failure here reaches the caller.
        If Not IO.Directory.Exists(SettingsPath) Then IO.Directory.CreateDirectory(SettingsPath)

        ' Order of preference is the main file, then the backup, then defaults. An unreadable file
        ' never throws to the caller.
        Try

            ' Attempt to load main settings file.
            If IO.File.Exists(SettingsFile) Then

                Return LoadSettings(SettingsFile)

            ElseIf IO.File.Exists(SettingsBackupFile) Then

                ' Main settings file not found; try backup file.
                Dim loadedSettings As SettingsContainer = LoadSettings(SettingsBackupFile)
                ' Restores the missing main file from the backup.
                IO.File.Copy(SettingsBackupFile, SettingsFile, True)
                Return loadedSettings

            Else

                ' No config file found.
                Return New SettingsContainer()

            End If

        Catch

            ' Main settings file caused error; try backup file.

            Try

                ' The corrupt main file is left in place until the next save replaces it.
                If IO.File.Exists(SettingsBackupFile) Then

                    Return LoadSettings(SettingsBackupFile)

                Else

                    Return New SettingsContainer()

                End If

            Catch

                Return New SettingsContainer()

            End Try

        End Try

    End Function

    ''' <summary>
    ''' Loads settings from the given path.
    ''' </summary>
    ''' <param name="strPath">
    ''' The path from which to load settings.
    ''' </param>
    Private Shared Function LoadSettings(strPath As String) As SettingsContainer

        ' Open settings file.
        Dim settingsFileInfo As New IO.FileInfo(strPath)
        If Not settingsFileInfo.Directory.Exists Then settingsFileInfo.Directory.Create()
        ' Throwing here sends the public overload to its backup fallback.
        If settingsFileInfo.Exists Then

            ' Load settings from file.
            Using fs As New IO.FileStream(settingsFileInfo.FullName, IO.FileMode.Open)

                Dim serializer As New XmlSerializer(GetType(SettingsContainer))
                Dim loadedSettings As SettingsContainer = DirectCast(serializer.Deserialize(fs), SettingsContainer)
                fs.Close()

                Return loadedSettings

            End Using

        Else

            ' Settings file not found.
            Throw New IO.FileNotFoundException("Settings file not found.", strPath)

        End If

    End Function

    Public Shared ReadOnly Property SettingsPath As String
        Get
            ' CommonApplicationData is shared by all users of the machine.
            Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), APPDATA_FOLDER_NAME)
        End Get
    End Property

    Public Shared ReadOnly Property LogPath As String
        Get
            Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), APPDATA_FOLDER_NAME, "Logs")
        End Get
    End Property

    Public Shared ReadOnly Property SettingsFile As String
        Get
            Return IO.Path.Combine(SettingsPath, "settings.xml")
        End Get
    End Property

    Public Shared ReadOnly Property SettingsBackupFile As String
        Get
            Return IO.Path.Combine(SettingsPath, "settings_backup.xml")
        End Get
    End Property

End Class
