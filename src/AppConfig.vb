' Holds the viewer's settings as shared module fields, reads them once from a small JSON file and
' writes them all back on request. Load and Save both call EnsurePath before touching the disk, so
' the file location is settled first, and both run under the same lock. Load pulls each key out
' with regular expressions instead of a JSON library and keeps the current value for any key that
' is absent or fails its check. Save rebuilds the whole file from the current fields.
Imports System.IO
Imports System.Globalization
Imports System.Text.RegularExpressions

Module AppConfig
    Private Const ConfigFileName As String = "SyveRa.json"
    Private _path As String
    Private ReadOnly _lock As New Object()
    ''' <summary>
    ''' Set before the file is read, so a missing or unreadable file still counts as loaded and
    ''' later Load calls return at once instead of retrying.
    ''' </summary>
    Private _loaded As Boolean = False

    Public ReadOnly Property ConfigPath As String
        Get
            EnsurePath()
            Return _path
        End Get
    End Property

    ''' <summary>
    ''' Picks the file location once per process: the program folder if a probe file can be written
    ''' there, otherwise a SyveRa folder in the roaming profile.
    ''' </summary>
    Private Sub EnsurePath()
        If _path Is Nothing Then
            Dim appPath As String = Path.Combine(Application.StartupPath, ConfigFileName)
            If IsDirWritable(Path.GetDirectoryName(appPath)) Then
                _path = appPath
            Else
                Dim roamingDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SyveRa")
                Try
                    ' A failure here is swallowed and _path is still set, so a later Save fails
                    ' inside its own Catch instead of throwing.
                    Directory.CreateDirectory(roamingDir)
                Catch
                End Try
                _path = Path.Combine(roamingDir, ConfigFileName)
            End If
        End If
    End Sub

    Private Function IsDirWritable(dir As String) As Boolean
        If String.IsNullOrEmpty(dir) OrElse Not Directory.Exists(dir) Then Return False
        Try
            ' The probe is opened with FileShare.None and then deleted. Any exception, such as
            ' access denied or a read-only folder, makes the folder count as not writable.
            Dim test As String = Path.Combine(dir, "~SyveRa.json.tmp")
            Using fs = New FileStream(test, FileMode.Create, FileAccess.Write, FileShare.None)
            End Using
            File.Delete(test)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Load accepts any value that parses with the invariant culture, such as "2.5", with no range
    ''' check. Save writes it with the same culture, so the file never holds a decimal comma.
    ''' </summary>
    Public RenderCap As Single = 4.0F

    ''' <summary>
    ''' Load takes whatever string it finds, without checking it.
    ''' </summary>
    Public DefaultZoom As String = "fit"

    ''' <summary>
    ''' Load keeps this and UiSize unchanged unless the file holds an integer from 0 to 2, so a
    ''' stored 3 leaves the default 0.
    ''' </summary>
    Public CloseMode As Integer = 0

    Public UiSize As Integer = 0

    ' 更新检测地址；为空时用 SettingsForm 自带的接口
    Public UpdateApiUrl As String = Nothing

    Public Sub Load()
        SyncLock _lock
            If _loaded Then Return
            _loaded = True
            Try
                EnsurePath()
                If Not File.Exists(_path) Then Exit Sub
                Dim json As String = File.ReadAllText(_path)
                ' 用宽松解析，兼容用户手改格式（可带空格、换行、任意顺序）
                Dim v As String
                Dim cap As Single
                v = ExtractValue(json, "RenderCap")
                If Not v Is Nothing AndAlso Single.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, cap) Then
                    RenderCap = cap
                End If
                v = ExtractValue(json, "DefaultZoom")
                If Not v Is Nothing Then DefaultZoom = v
                Dim cm As Integer
                v = ExtractValue(json, "CloseMode")
                If Not v Is Nothing AndAlso Integer.TryParse(v, cm) AndAlso cm >= 0 AndAlso cm <= 2 Then
                    CloseMode = cm
                End If
                Dim us As Integer
                v = ExtractValue(json, "UiSize")
                If Not v Is Nothing AndAlso Integer.TryParse(v, us) AndAlso us >= 0 AndAlso us <= 2 Then
                    UiSize = us
                End If
                ' Assigned without a check, so an absent key resets it to Nothing, and Save then
                ' leaves the key out of the file.
                UpdateApiUrl = ExtractValue(json, "UpdateApiUrl")
            Catch
            End Try
        End SyncLock
    End Sub

    Public Sub Save()
        SyncLock _lock
            Try
                EnsurePath()
                ' Writes every key on a single line in a fixed order. DefaultZoom and UpdateApiUrl
                ' are placed between quotes exactly as they are.
                Dim json As String = "{""RenderCap"": " & RenderCap.ToString(CultureInfo.InvariantCulture) & ", ""DefaultZoom"": """ & DefaultZoom & """, ""CloseMode"": " & CloseMode.ToString(CultureInfo.InvariantCulture) & ", ""UiSize"": " & UiSize.ToString(CultureInfo.InvariantCulture) & If(UpdateApiUrl Is Nothing, "", ", ""UpdateApiUrl"": """ & UpdateApiUrl & """") & "}"
                File.WriteAllText(_path, json)
            Catch
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the first match only. The key is matched case-sensitively and must appear in quotes.
    ''' For "CloseMode": 2 the quoted pattern fails, and the second pattern captures "2". For
    ''' "RenderCap":3.5} the capture stops at the brace and gives "3.5".
    ''' </summary>
    Private Function ExtractValue(ByVal json As String, ByVal key As String) As String
        If String.IsNullOrEmpty(json) Then Return Nothing
        ' 先匹配带引号的字符串值
        Dim m As Match = Regex.Match(json, """" & key & """\s*:\s*""([^""]*)""")
        If m.Success Then Return m.Groups(1).Value
        ' 再匹配数值 / bool 等
        m = Regex.Match(json, """" & key & """\s*:\s*([^,}\s""]+)")
        If m.Success Then Return m.Groups(1).Value
        Return Nothing
    End Function

End Module
