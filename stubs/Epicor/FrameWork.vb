' Stand-in for the ERP's client assemblies (Epicor.Mfg.UI.FrameWork): the launcher that the ERP's
' client makes for a signed-in session. The program only creates it.

Namespace Epicor.Mfg.UI.FrameWork

    Public Interface ILaunch
    End Interface

    Public Class ILauncher
        Implements ILaunch

        Public Sub New(ByVal session As Epicor.Mfg.Core.Session)
        End Sub
    End Class

End Namespace
