Namespace GalriTec.Evermark.UnitMaster
    ''' <summary>
    ''' The station's main window. It opens where the settings say and stores its placement when
    ''' it closes.
    ''' </summary>
    Public Class MainForm
        Inherits Form

        Public Shared Sub Main()
            Application.Run(New MainForm())
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            Bounds = App.Configuration.Bounds
            WindowState = App.Configuration.WindowState
            MyBase.OnLoad(e)
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            ' RestoreBounds holds the normal-state bounds only while the window is not Normal.
            App.Configuration.WindowState = WindowState
            App.Configuration.Bounds = If(WindowState = FormWindowState.Normal, Bounds, RestoreBounds)
            App.Configuration.Write()
            MyBase.OnFormClosed(e)
        End Sub
    End Class
End Namespace
