' Holds one shared AppConfig, loaded once in the shared constructor; if loading throws, the config
' file is renamed aside with a timestamp, a fresh config is loaded and the error is logged.
Imports System.IO

Namespace GalriTec.Evermark.UnitMaster
    Public Class App
        Shared Sub New()
            Configuration = New AppConfig
            Try

                Configuration.Initialize()
            Catch ex As Exception
                ' The cast expects the file provider that AppConfig creates by default.
                Dim cpName = DirectCast(Configuration.Provider, Westwind.Utilities.Configuration.ConfigurationFileConfigurationProvider(Of AppConfig)).ConfigurationFile
                Dim newName = Path.Combine(Path.GetDirectoryName(cpName),
                                    String.Format("{0}_invalid_at_{1}.xml", AppConfig.NamespaceName, Now.ToString("yyyy-MM-dd-HH-mm-ss-fff"))
                                    )
                ' Moving the file away lets the next Initialize start without the bad contents.
                File.Move(cpName, newName)
                Configuration = New AppConfig()
                Configuration.Initialize()
                ActivityLogger.Log(String.Format("The configuration file is probably bad: deleted to create anew: {0}", ex))
            End Try

        End Sub
        Public Shared Configuration As AppConfig
    End Class
End Namespace
