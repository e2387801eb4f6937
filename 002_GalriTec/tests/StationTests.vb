Imports System.Globalization
Imports System.Threading
Imports AppSupport
Imports GalriTec.Evermark.UnitMaster

''' <summary>
''' These tests share the station's data folder, settings file and activity log, so they stay in
''' one class and run one at a time. A settings file that was there before is put back afterwards.
''' </summary>
Public Class StationTests
    Implements IDisposable

    ''' <summary>
    ''' Initialize writes its defaults to this file when none exists, and the tests read it back as
    ''' text.
    ''' </summary>
    Private Shared ReadOnly ConfigFile As String = Path.Combine(PathHelper.GetDataFolder(), AppConfig.NamespaceName & ".config")
    ''' <summary>
    ''' Holds a settings file that existed before a test, so the test starts with none and the file
    ''' can be put back afterwards.
    ''' </summary>
    Private Shared ReadOnly SavedFile As String = ConfigFile & ".saved"
    ''' <summary>
    ''' The log name carries the day it was computed, so the tests only look at text added after
    ''' they start.
    ''' </summary>
    Private Shared ReadOnly LogFile As String = "C:\Logs\ActivityLog\ActivityLog" & Date.Now.ToString("yyyy-MM-dd") & ".txt"

    Public Sub New()
        If File.Exists(ConfigFile) Then File.Move(ConfigFile, SavedFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deleting first matters, because File.Move throws if the destination file already exists.
        File.Delete(ConfigFile)
        If File.Exists(SavedFile) Then File.Move(SavedFile, ConfigFile)
    End Sub

    <Fact>
    Public Sub StartOpensMainWindowAtStoredPlacementAndStoresItOnClosing()
        ' The stored placement must be set before Main runs, because OnLoad copies it into the
        ' window.
        App.Configuration.Bounds = New Rectangle(40, 30, 500, 300)
        Dim opened As Rectangle
        Dim onIdle As EventHandler = Nothing
        ' The handler removes itself first so it fires only once; closing the only open form ends
        ' Application.Run, and Main returns.
        onIdle = Sub()
                     RemoveHandler Application.Idle, onIdle
                     Dim form = Application.OpenForms(0)
                     opened = form.Bounds
                     form.Bounds = New Rectangle(60, 50, 400, 200)
                     form.Close()
                 End Sub
        AddHandler Application.Idle, onIdle
        MainForm.Main()
        Assert.Equal(New Rectangle(40, 30, 500, 300), opened)
        ' A fresh AppConfig reads the file OnFormClosed wrote; the window stayed Normal, so Bounds
        ' was stored rather than RestoreBounds.
        Dim stored As New AppConfig()
        stored.Initialize()
        Assert.Equal(New Rectangle(60, 50, 400, 200), stored.Bounds)
        Assert.Equal(FormWindowState.Normal, stored.WindowState)
    End Sub

    <Fact>
    Public Sub FirstStartWritesDefaultsThatLaterStartsRead()
        Assert.EndsWith(Path.Combine("GalriTec", "UnitMaster"), PathHelper.GetDataFolder())
        Dim first As New AppConfig()
        first.Initialize()
        Dim text = File.ReadAllText(ConfigFile)
        ' With no settings file present, Initialize writes these default values.
        Assert.Contains("<add key=""Bounds"" value=""188, 1, 1159, 918"" />", text)
        Assert.Contains("<add key=""StationName"" value=""Scanning Station"" />", text)
        first.CurrentProductionRun = 42
        first.Write()
        Dim later As New AppConfig()
        later.Initialize()
        Assert.Equal(42, later.CurrentProductionRun)
    End Sub

    <Fact>
    Public Sub BadSettingsFileIsSetAsideRecreatedAndLogged()
        Call New AppConfig().Initialize()
        ' The default run number 0 becomes non-numeric text, so reading that setting fails on the
        ' next start.
        File.WriteAllText(ConfigFile, File.ReadAllText(ConfigFile).Replace("""CurrentProductionRun"" value=""0""", """CurrentProductionRun"" value=""abc"""))
        Dim setAside = Function() Directory.GetFiles(PathHelper.GetDataFolder(), AppConfig.NamespaceName & "_invalid_at_*.xml")
        ' Files already set aside are taken first, so Except leaves only the one this start
        ' creates, and Single requires exactly one.
        Dim before = setAside()
        Dim logBefore = If(File.Exists(LogFile), File.ReadAllText(LogFile), "")

        ' App's shared constructor runs once per AppDomain, so the start runs in a new one.
        Dim domain = AppDomain.CreateDomain("Start", Nothing, AppDomain.CurrentDomain.SetupInformation)
        ' In the new domain, App.Configuration triggers App's shared constructor, which meets the
        ' bad file; the run number then reads as the default 0.
        domain.DoCallBack(AddressOf ReadConfiguration)
        AppDomain.Unload(domain)

        Dim badFile = setAside().Except(before).Single()
        Assert.Contains("value=""abc""", File.ReadAllText(badFile))
        File.Delete(badFile)
        ' The recreated file holds the default run number again.
        Assert.Contains("""CurrentProductionRun"" value=""0""", File.ReadAllText(ConfigFile))
        Assert.Contains("The configuration file is probably bad", File.ReadAllText(LogFile).Substring(logBefore.Length))
    End Sub

    Private Shared Sub ReadConfiguration()
        Assert.Equal(0, App.Configuration.CurrentProductionRun)
    End Sub

    <Fact>
    Public Sub LogLinesAreTimestamped()
        Dim culture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        ActivityLogger.Log("Unit scanned")
        ' The invariant culture gives a 19-character timestamp such as 01/31/2024 13:05:09,
        ' followed by a colon and a space.
        Assert.Matches("^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d: Unit scanned$", File.ReadAllLines(LogFile).Last())
        ' A timestamp of another length than 19 characters is followed by a space alone.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        ActivityLogger.Log("Unit scanned")
        Assert.Matches("^\d+/\d+/\d{4} \d+:\d\d:\d\d [AP]M Unit scanned$", File.ReadAllLines(LogFile).Last())
        ' The thread's culture is put back so later code on it formats as before.
        Thread.CurrentThread.CurrentCulture = culture
        ' On a machine without the log folder, the first line makes it.
        Dim pathField = GetType(ActivityLogger).GetField("LogPathName", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim fixedPath = pathField.GetValue(Nothing)
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        pathField.SetValue(Nothing, Path.Combine(folder, "ActivityLog", "ActivityLog.txt"))
        Try
            ActivityLogger.Log("Unit scanned")
        Finally
            pathField.SetValue(Nothing, fixedPath)
        End Try
        ' Single shows that the file did not exist before and holds only this one line.
        Assert.EndsWith("Unit scanned", File.ReadAllLines(Path.Combine(folder, "ActivityLog", "ActivityLog.txt")).Single())
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub FileNamesLoseForbiddenCharacters()
        ' SanitizeFileName drops the slash, while ReplaceInvalidFileNameChars puts the given
        ' character in its place.
        Assert.Equal("AB", PathHelper.SanitizeFileName("A/B"))
        Assert.Equal("A_B", PathHelper.ReplaceInvalidFileNameChars("A/B", "_"c))
    End Sub
End Class
