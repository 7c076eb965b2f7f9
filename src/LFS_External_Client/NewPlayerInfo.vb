Namespace LFS_External_Client
''' <summary>
''' One entry of Form1.Vehicles: a player's car (PLID) as IS_NPL announced it, with the connection
''' (UNID) that drives it.
''' </summary>
Public Class NewPlayerInfo
    Public PLID As Byte
    Public UNID As Byte
    Public PName As String
    Public CName As String
    Public Plate As String
    Public SName As String
    Public PType As Byte
    Public Flags As UShort
    Public Pass As Byte
    Public H_MASS As Byte
    Public H_TRes As Byte
    Public tyre_FL As Byte
    Public tyre_FR As Byte
    Public tyre_RL As Byte
    Public tyre_RR As Byte
End Class
End Namespace
