' Finds image and icon assets in a few candidate folders, falling back to placeholders, and keeps
' user preferences in an XML file under the per-user application data folder. AppPreferences is
' read and written with XmlSerializer. The serializer skips the plain SavedPassword and instead
' uses SavedPasswordSerialized, which encrypts the value with Windows DPAPI for the current user
' on write and decrypts it on read. Server host, port and TLS defaults come from environment
' variables when set, else from built-in values. Load and Save discard every exception, so a
' missing or unreadable file yields fresh defaults.
Imports System.IO
Imports System.Reflection
Imports System.Text

Public Module AssetLoader
    ''' <summary>
    ''' Searched in this order: the base directory, the startup path, then a folder two levels above
    ''' the startup path.
    ''' </summary>
    Private ReadOnly CandidateAssetRoots As String() = {
        Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Assets"),
        Path.Combine(Application.StartupPath, "Assets"),
        Path.GetFullPath(Path.Combine(Application.StartupPath, "..", "..", "Assets"))
    }

    ''' <summary>
    ''' Returns the first candidate that exists on disk; the callers below check existence again
    ''' because the fallback path may not exist.
    ''' </summary>
    Private Function ResolveAssetPath(fileName As String) As String
        For Each root In CandidateAssetRoots
            Dim fullPath = Path.Combine(root, fileName)
            If File.Exists(fullPath) Then
                Return fullPath
            End If
        Next

        ' With no match, a path under the first root is returned so callers still get a usable
        ' path and choose their own placeholder.
        Return Path.Combine(CandidateAssetRoots(0), fileName)
    End Function

    Public Function LoadBitmap(fileName As String) As Bitmap
        Dim fullPath = ResolveAssetPath(fileName)
        ' A missing asset yields a 1x1 bitmap instead of an exception.
        If Not File.Exists(fullPath) Then
            Return New Bitmap(1, 1)
        End If

        ' Copying into a new Bitmap and disposing the source releases the file lock Image.FromFile
        ' holds, so the asset file stays free while the bitmap is in use.
        Using sourceImage As Image = Image.FromFile(fullPath)
            Return New Bitmap(sourceImage)
        End Using
    End Function

    Public Function LoadIcon(fileName As String) As Icon
        Dim fullPath = ResolveAssetPath(fileName)
        If Not File.Exists(fullPath) Then
            ' A missing icon falls back to the stock application icon.
            Return SystemIcons.Application
        End If

        Return New Icon(fullPath)
    End Function
End Module

Public Class AppPreferences
    Public Property AutoLogOnEnabled As Boolean

    Public Property SavedUserId As String

    Public Property SavedJumpArea As String

    Public Property SavedJumpRoom As String

    Public Property MiniChatRememberedX As Integer

    Public Property MiniChatRememberedY As Integer

    Public Property MiniChatHasRememberedLocation As Boolean

    Public Property IncomingIMRememberedX As Integer

    Public Property IncomingIMRememberedY As Integer

    Public Property IncomingIMHasRememberedLocation As Boolean

    Public Property PlayInstantMessageAlertSound As Boolean = True

    Public Property ShowInstantMessageAlert As Boolean = True

    Public Property UseProductionServer As Boolean = True

    ''' <summary>
    ''' Initializers run on every construction, including during deserialization, so a preferences
    ''' file that lacks these elements keeps the environment or built-in defaults.
    ''' </summary>
    Public Property ProductionServerHost As String = GetDefaultProductionServerHost()

    Public Property ProductionServerPort As Integer = GetDefaultProductionServerPort()

    Public Property UseTlsForProductionServer As Boolean = GetDefaultUseTlsForProductionServer()

    <Xml.Serialization.XmlIgnore>
    Public Property SavedPassword As String
        Get
            Return mSavedPassword
        End Get
        Set(value As String)
            ' Null becomes empty, so ProtectPassword and HasSavedCredentials always receive a
            ' string.
            mSavedPassword = If(value, String.Empty)
        End Set
    End Property

    <Xml.Serialization.XmlElement("SavedPassword")>
    Public Property SavedPasswordSerialized As String
        Get
            ' The serialized form is "DPAPI:" plus Base64 of the encrypted UTF-8 bytes; an empty
            ' password serializes as an empty string.
            Return ProtectPassword(mSavedPassword)
        End Get
        Set(value As String)
            ' A stored value without the prefix is taken as plain text; a prefixed value that
            ' cannot be decrypted, for example under another Windows user, becomes empty.
            mSavedPassword = UnprotectPassword(value)
        End Set
    End Property

    Private mSavedPassword As String

    Public Shared Function Load() As AppPreferences
        Try
            Dim path = GetPreferencesPath()
            If Not File.Exists(path) Then
                Return New AppPreferences()
            End If

            Using stream = File.OpenRead(path)
                Dim serializer As New Xml.Serialization.XmlSerializer(GetType(AppPreferences))
                Return DirectCast(serializer.Deserialize(stream), AppPreferences)
            End Using
        Catch
            Return New AppPreferences()
        End Try
    End Function

    Public Sub Save()
        Try
            Dim preferencesPath = GetPreferencesPath()
            Dim directoryPath = Path.GetDirectoryName(preferencesPath)
            If Not Directory.Exists(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            ' File.Create truncates any existing file, so each save rewrites it whole.
            Using stream = File.Create(preferencesPath)
                Dim serializer As New Xml.Serialization.XmlSerializer(GetType(AppPreferences))
                serializer.Serialize(stream, Me)
            End Using
        Catch
        End Try
    End Sub

    Public Function HasSavedCredentials() As Boolean
        Return Not String.IsNullOrWhiteSpace(SavedUserId) AndAlso
               Not String.IsNullOrWhiteSpace(SavedPassword)
    End Function

    Public Shared Function ShouldExposeServerSettings() As Boolean
        ' A non-blank variable decides on its own, and any value outside IsTruthy's list turns the
        ' settings off; when it is unset, the settings show only while a debugger is attached.
        Dim explicitValue = Environment.GetEnvironmentVariable("PRODIGY_ENABLE_SERVER_SETTINGS")
        If Not String.IsNullOrWhiteSpace(explicitValue) Then
            Return IsTruthy(explicitValue)
        End If

        Return Debugger.IsAttached
    End Function

    Public Shared Function GetDefaultProductionServerHost() As String
        Dim explicitValue = Environment.GetEnvironmentVariable("PRODIGY_DEFAULT_SERVER_HOST")
        If Not String.IsNullOrWhiteSpace(explicitValue) Then
            Return explicitValue.Trim()
        End If

        Return "chat.communicator.example"
    End Function

    Public Shared Function GetDefaultProductionServerPort() As Integer
        Dim explicitValue = Environment.GetEnvironmentVariable("PRODIGY_DEFAULT_SERVER_PORT")
        Dim port As Integer

        ' TryParse fails on an unset (null) variable, and values such as "0" or "70000" fail the
        ' range check, so all of these fall back to 7000.
        If Integer.TryParse(explicitValue, port) AndAlso port > 0 AndAlso port <= UShort.MaxValue Then
            Return port
        End If

        Return 7000
    End Function

    Public Shared Function GetDefaultUseTlsForProductionServer() As Boolean
        Dim explicitValue = Environment.GetEnvironmentVariable("PRODIGY_DEFAULT_SERVER_TLS")
        ' TLS stays on unless the variable is set, and then any value IsTruthy rejects, such as
        ' "false" or "off", turns it off.
        If String.IsNullOrWhiteSpace(explicitValue) Then
            Return True
        End If

        Return IsTruthy(explicitValue)
    End Function

    Private Shared Function GetPreferencesPath() As String
        Return Path.Combine(
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Sample Vendor", "ProdigyCommunicatorRebuild"),
            "preferences.xml")
    End Function

    Private Shared Function IsTruthy(value As String) As Boolean
        ' Trimming and lowercasing make " Yes " count as true.
        Dim normalized = value.Trim().ToLowerInvariant()
        Return normalized = "1" OrElse
               normalized = "true" OrElse
               normalized = "yes" OrElse
               normalized = "on"
    End Function

    Private Shared Function ProtectPassword(password As String) As String
        If String.IsNullOrEmpty(password) Then Return String.Empty

        Try
            Dim encrypted = Security.Cryptography.ProtectedData.Protect(
                Encoding.UTF8.GetBytes(password),
                Nothing,
                Security.Cryptography.DataProtectionScope.CurrentUser)
            Return "DPAPI:" & Convert.ToBase64String(encrypted)
        Catch
            Return password
        End Try
    End Function

    Private Shared Function UnprotectPassword(storedValue As String) As String
        If String.IsNullOrEmpty(storedValue) Then Return String.Empty
        ' The ordinal prefix check makes "dpapi:" lowercase count as plain text.
        If Not storedValue.StartsWith("DPAPI:", StringComparison.Ordinal) Then
            Return storedValue
        End If

        Try
            Dim encrypted = Convert.FromBase64String(storedValue.Substring("DPAPI:".Length))
            Dim decrypted = Security.Cryptography.ProtectedData.Unprotect(
                encrypted,
                Nothing,
                Security.Cryptography.DataProtectionScope.CurrentUser)
            Return Encoding.UTF8.GetString(decrypted)
        Catch
            Return String.Empty
        End Try
    End Function
End Class
