' Declares a container class that takes everything from its base unchanged.
Imports System.Data.SqlClient


Public Class TsMatContainer
    Inherits Fennoza.AWTruckBase.TsMatContainer


End Class
