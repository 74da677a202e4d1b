' Holds the state the other DualGuns parts share: SecondGunList, the player's active second gun,
' and one entry per gun model.
Partial Public Class DualGuns

    Private SecondGunList As New List(Of TSecondGun)
    Private tmpSecondGun As TSecondGun
    Private playerDualGun As TSecondGun
    Private glock, deagle, uzi, mp5, ak47, m4, shotgun, baretta, CZ75, SawOffSG As TSecondGun
    Private Uzi2, SweeperSG, Pistol44, P90, Deagle2, AA12, AA12Exp As TSecondGun

End Class
