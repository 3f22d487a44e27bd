' Exposes the base TrkScore type unchanged, adding no members.
Option Explicit On

Imports Fennoza.AWTruckBase
Public Class TrkScore : Inherits AWTruckBase.TrkScore

End Class
