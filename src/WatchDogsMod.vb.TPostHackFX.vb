Imports GTA
Imports System.Windows.Forms

Partial Public Class WatchDogsMod

    Partial Private Class TPostHackFX
    End Class

End Class
