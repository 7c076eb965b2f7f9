' Stand-in for the InSim/OutGauge client library: the packets that Form1 names, with the fields
' that it reads, decoded from InSim 4's and OutGauge's byte layouts. The types that Form1
' only names in its handlers carry no fields.
Namespace Packets

    Friend Module Wire
        ''' <summary>Reads a char[length] field up to its first zero byte.</summary>
        Friend Function Text(ByVal data As Byte(), ByVal offset As Integer, ByVal length As Integer) As String
            Dim count As Integer = Array.IndexOf(data, CByte(0), offset, length) - offset
            If count < 0 Then count = length
            Return System.Text.Encoding.UTF8.GetString(data, offset, count)
        End Function
    End Module

    Public Class IS_NCN
        Public UCID As Byte
        Public UName As String
        Public PName As String
        Public Admin As Byte
        Public Flags As Byte

        Friend Sub New(ByVal data As Byte())
            UCID = data(3)
            UName = Wire.Text(data, 4, 24)
            PName = Wire.Text(data, 28, 24)
            Admin = data(52)
            Flags = data(54)
        End Sub
    End Class

    Public Class IS_CNL
        Public UCID As Byte

        Friend Sub New(ByVal data As Byte())
            UCID = data(3)
        End Sub
    End Class

    Public Class IS_CPR
        Public UCID As Byte
        Public PName As String
        Public Plate As String

        Friend Sub New(ByVal data As Byte())
            UCID = data(3)
            PName = Wire.Text(data, 4, 24)
            Plate = Wire.Text(data, 28, 8)
        End Sub
    End Class

    Public Class IS_NPL
        Public PLID As Byte
        Public UCID As Byte
        Public PType As Byte
        Public Flags As UShort
        Public PName As String
        Public Plate As String
        Public CName As String
        Public SName As String
        Public Tyre_FL As Byte
        Public Tyre_FR As Byte
        Public Tyre_RL As Byte
        Public Tyre_RR As Byte
        Public H_Mass As Byte
        Public H_TRes As Byte
        Public Pass As Byte

        Friend Sub New(ByVal data As Byte())
            PLID = data(3)
            UCID = data(4)
            PType = data(5)
            Flags = BitConverter.ToUInt16(data, 6)
            PName = Wire.Text(data, 8, 24)
            Plate = Wire.Text(data, 32, 8)
            CName = Wire.Text(data, 40, 4)
            SName = Wire.Text(data, 44, 16)
            Tyre_FL = data(60)
            Tyre_FR = data(61)
            Tyre_RL = data(62)
            Tyre_RR = data(63)
            H_Mass = data(64)
            H_TRes = data(65)
            Pass = data(67)
        End Sub
    End Class

    Public Class IS_PLL
        Public PLID As Byte

        Friend Sub New(ByVal data As Byte())
            PLID = data(3)
        End Sub
    End Class

    Public Class IS_TOC
        Public PLID As Byte
        Public OldUCID As Byte
        Public NewUCID As Byte

        Friend Sub New(ByVal data As Byte())
            PLID = data(3)
            OldUCID = data(4)
            NewUCID = data(5)
        End Sub
    End Class

    Public Class IS_LAP
        Public LTime As UInteger
        Public LapsDone As UShort

        Friend Sub New(ByVal data As Byte())
            LTime = BitConverter.ToUInt32(data, 4)
            LapsDone = BitConverter.ToUInt16(data, 12)
        End Sub
    End Class

    Public Class IS_SPX
        Public STime As UInteger

        Friend Sub New(ByVal data As Byte())
            STime = BitConverter.ToUInt32(data, 4)
        End Sub
    End Class

    Public Class IS_RST
        Public Track As String

        Friend Sub New(ByVal data As Byte())
            Track = Wire.Text(data, 8, 6)
        End Sub
    End Class

    Public Class IS_ISM
        Public Host As Byte
        Public HName As String

        Friend Sub New(ByVal data As Byte())
            Host = data(4)
            HName = Wire.Text(data, 8, 32)
        End Sub
    End Class

    ''' <summary>One OutGauge datagram.</summary>
    Public Class OutGaugePack
        ''' <summary>
        ''' Only three OutGauge fields are decoded, and the rest of the 92-byte datagram, such as
        ''' speed and RPM, is not read here.
        ''' </summary>
        Public Time As UInteger
        Public Car As String
        Public Fuel As Single

        Friend Sub New(ByVal data As Byte())
            Time = BitConverter.ToUInt32(data, 0)
            Car = Wire.Text(data, 4, 4)
            Fuel = BitConverter.ToSingle(data, 28)
        End Sub
    End Class

    ''' <summary>
    ''' This stub's IS_VER has no fields, whereas InSim's IS_VER carries the game's version, product
    ''' and InSim version.
    ''' </summary>
    Public Class IS_VER
    End Class

    Public Class IS_MSO
    End Class

    Public Class IS_PFL
    End Class

    Public Class IS_PLP
    End Class

    Public Class IS_FIN
    End Class

    Public Class IS_CRS
    End Class

    Public Class IS_PIT
    End Class

    Public Class IS_PSF
    End Class

    Public Class IS_AXO
    End Class

    Public Class IS_BFN
    End Class

    Public Class IS_BTC
    End Class

    Public Class IS_BTT
    End Class

    Public Class IS_PEN
    End Class

    Public Class IS_FLG
    End Class

    Public Class IS_PLA
    End Class

    Public Class IS_CCH
    End Class

    Public Class IS_STA
    End Class

    Public Class IS_REO
    End Class

    Public Class IS_RES
    End Class

    Public Class IS_AXI
    End Class

    Public Class IS_CPP
    End Class

    Public Class IS_VTN
    End Class

    Public Class IS_MCI
    End Class

    Public Class IS_NLP
    End Class

    Public Class IS_III
    End Class

    Public Class OutSimPack
    End Class
End Namespace
