' Builds and checks registration codes that mix a product key with one-byte XOR checksums of the
' licensee and of machine traits: processor name, system product name and MAC address. Code lays
' these bytes into two UInt32 values and formats them as dashed decimal text. Verify first tries
' an exact rebuild, then decodes the text and compares only the product, key, licensee and system
' checksums. Install IDs combine a date checksum with the processor checksum.
Option Explicit On
Option Strict On

Imports Galtario.Data
Imports System.Net.NetworkInformation
Imports System.Text
Imports Microsoft.Win32

Namespace Global.Galtario.RegisterProduct
''' <summary>
''' Provides methods to create and verify registration codes for gSQL.
''' 提供用于为 gSQL 创建和验证注册码的方法。
''' </summary>
Friend NotInheritable Class RCode
    Private Sub New()
        ' void.
    End Sub

    Private Shared ReadOnly Property Processor As String
        Get
            If OperatingSystem.IsWindows Then
                ' Registry.GetValue returns Nothing when the key is missing. Appending "" turns
                ' that into an empty string, whose checksum is 0, as on non-Windows systems.
                Return CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\CentralProcessor\0", "ProcessorNameString", "")) & ""
            End If

            Return String.Empty
        End Get
    End Property

    Private Shared ReadOnly Property System As String
        Get
            If OperatingSystem.IsWindows Then
                Return CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\BIOS", "SystemProductName", "")) & ""
            End If

            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Returns the address of the first Ethernet adapter in enumeration order. It returns Nothing
    ''' on an exception, when there are no adapters or when none is Ethernet, and CalcCRC maps
    ''' Nothing to 0.
    ''' </summary>
    Private Shared ReadOnly Property MacAddress As Byte()
        Get
            Dim adapters As NetworkInterface()

            Try
                adapters = NetworkInterface.GetAllNetworkInterfaces()
            Catch ex As NetworkInformationException
                ' 在 Linux 环境中没有网卡时可能发生此异常
                Return Nothing
            End Try

            If adapters Is Nothing Then
                Return Nothing
            End If

            If adapters.Length < 1 Then
                Return Nothing
            End If

            For Each adapter As NetworkInterface In adapters

                If adapter.NetworkInterfaceType = NetworkInterfaceType.Ethernet Then
                    Return adapter.GetPhysicalAddress.GetAddressBytes
                End If

            Next

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Creates the registration code for specified product.
    ''' 为指定的产品创建注册码。
    ''' </summary>
    ''' <param name="productCode">The product code (activation code) </param>
    ''' <param name="Licensee">User name </param>
    ''' <returns>Registration code of gSQL.</returns>
    Friend Shared Function Code(productCode As String, Licensee As String) As String
        Dim pc As PCode = New PCode(productCode)
        ' The four key bytes follow the machine's byte order. Verify uses the same BitConverter
        ' calls to split them, so the two sides agree on one machine type.
        Dim bytes As Byte() = BitConverter.GetBytes(pc.Key)

        ' First UInt32 layout: key bytes 0 and 1, licensee checksum, processor checksum. Second
        ' UInt32 layout: key bytes 2 and 3, system checksum, MAC checksum.
        Dim codeBytes As Byte() = New Byte(7) {}
        codeBytes(0) = bytes(0)
        codeBytes(1) = bytes(1)
        codeBytes(2) = CalcCRC(Licensee)
        codeBytes(3) = CalcCRC(Processor)

        codeBytes(4) = bytes(2)
        codeBytes(5) = bytes(3)
        codeBytes(6) = CalcCRC(System)
        codeBytes(7) = CalcCRC(MacAddress)

        ' This gives 3 + 10 + 10 = 23 digits. The dashes are inserted from the right, so each
        ' earlier index stays valid, and the result is grouped 5-5-5-5-3.
        Return String.Concat(
            pc.Product.ToString(Globalization.CultureInfo.InvariantCulture).PadLeft(3, "0"c),
            BitConverter.ToUInt32(codeBytes, 0).ToString(Globalization.CultureInfo.InvariantCulture).PadLeft(10, "0"c),
            BitConverter.ToUInt32(codeBytes, 4).ToString(Globalization.CultureInfo.InvariantCulture).PadLeft(10, "0"c)
        ).Insert(20, "-").Insert(15, "-").Insert(10, "-").Insert(5, "-")
    End Function

    ''' <summary>
    ''' Verifies the registration code.
    ''' 验证注册码。
    ''' </summary>
    ''' <param name="productCode">Product code (Activation-Key) </param>
    ''' <param name="regCode">Registration code, includes "-" char.</param>
    ''' <param name="Licensee"> Username or Company name</param>
    ''' <returns><c>true</c> if valid; otherwise, <c>false</c>.</returns>
    Friend Shared Function Verify(productCode As String, regCode As String, Licensee As String) As Boolean
        Try
            ' An exact match needs the same processor and MAC checksums as this machine, including
            ' the dashes.
            If Code(productCode, Licensee) = regCode Then
                Return True
            End If

            ' Fallback: after the dashes are removed, the digits are read back at offsets 0, 3 and
            ' 13 as laid out by Code.
            regCode = regCode.Replace("-", "")

            Dim expectedPC As Byte = Byte.Parse(regCode.Substring(0, 3), Globalization.CultureInfo.InvariantCulture)
            Dim expectedKey As UInt32 = UInt32.Parse(regCode.Substring(3, 10), Globalization.CultureInfo.InvariantCulture)

            Dim expectedUser As Byte
            Dim expectedCM As Byte

            ' Despite its name, this holds the second UInt32: key bytes 2 and 3, the system
            ' checksum and the MAC checksum.
            Dim expectedCPU As UInt32 = UInt32.Parse(regCode.Substring(13, 10), Globalization.CultureInfo.InvariantCulture)

            Dim codeBytes As Byte() = BitConverter.GetBytes(expectedKey)
            Dim cpuBytes As Byte() = BitConverter.GetBytes(expectedCPU)

            expectedUser = codeBytes(2)
            expectedCM = cpuBytes(2)

            ' The key is rebuilt from the low two bytes of each half, reversing the split done in
            ' Code.
            codeBytes(2) = cpuBytes(0)
            codeBytes(3) = cpuBytes(1)
            expectedKey = BitConverter.ToUInt32(codeBytes, 0)

            Dim pc As PCode = New PCode(productCode)
            ' Each match sets one bit (product 1, key 2, licensee 4, system 8). All four must
            ' match to reach 15. Processor and MAC checksums are not compared, so only the
            ' exact-match path depends on them.
            Dim pr As Integer = If(expectedPC = pc.Product, 1, 0)
            pr += If(expectedKey = pc.Key, 2, 0)
            pr += If(expectedUser = CalcCRC(Licensee), 4, 0)
            pr += If(expectedCM = CalcCRC(System), 8, 0)

            If pr = 15 Then
                Return True
            End If

        Catch ex As ArgumentException
            ' ignore

        Catch ex As NullReferenceException
            ' ignore

        Catch ex As InvalidCastException
            ' ignore
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Removes spaces and XORs the ASCII bytes. "AB" gives 0x41 Xor 0x42 = 0x03, and "A B" gives
    ''' the same value. Empty or Nothing gives 0. Non-ASCII characters become '?' before folding.
    ''' </summary>
    Private Shared Function CalcCRC(s As String) As Byte
        Dim crc As Byte = 0
        If s Is Nothing Then
            Return crc
        End If

        Dim bytes As Byte() = Encoding.ASCII.GetBytes(s.Replace(" ", ""))
        For i As Integer = 0 To bytes.Length - 1
            crc = crc Xor bytes(i)
        Next

        Return crc
    End Function

    ''' <summary>
    ''' Same XOR fold over raw bytes, with no space removal. Nothing gives 0.
    ''' </summary>
    Private Shared Function CalcCRC(bytes As Byte()) As Byte
        Dim crc As Byte = 0
        If bytes Is Nothing Then
            Return crc
        End If

        For i As Integer = 0 To bytes.Length - 1
            crc = crc Xor bytes(i)
        Next

        Return crc
    End Function

    Friend Shared Function GetInstallId(dt As Date) As Integer
        ' The XOR of the eight ToBinary bytes goes in bits 8–15 and the processor checksum in bits
        ' 0–7, so the result lies between 0 and 65535.
        Dim i As Integer = CInt(CalcCRC(BitConverter.GetBytes(dt.ToBinary()))) << 8
        Return i + CalcCRC(Processor)
    End Function

    Friend Shared Function VerifyInstallId(dt As Date, installId As Integer) As Boolean
        ' Recomputes the ID, so it only matches for the same date value on a machine with the same
        ' processor name checksum.
        Return installId = GetInstallId(dt)
    End Function

End Class
End Namespace
