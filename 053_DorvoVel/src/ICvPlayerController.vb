' Declares the contract for a type that holds a main CvPlayer and can connect to or disconnect
' from one.
Option Explicit On
Option Strict On
Imports DorvoVel.PlayerControl
Friend Interface ICvPlayerController
    Property MainPlayer As PlayerControl.CvPlayer
    Sub ConnectToPlayer(ByVal lpCntPlayer As PlayerControl.CvPlayer)
    Sub DisconnectFromPlayer()
End Interface
