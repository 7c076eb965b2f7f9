Namespace LFS_External_Client
''' <summary>
''' One entry of Form1.Connections: a connection (UCID) as IS_NCN announced it, renamed by IS_CPR.
''' </summary>
Public Class ClientDetails
    Public UNID As Byte
    Public U_Name As String
    Public P_Name As String
    Public Admin As Byte
    Public Flags As Byte
End Class
End Namespace
