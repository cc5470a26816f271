' Builds and checks registration codes that tie a product code to a licensee and to the current
' machine. Code takes two bytes each from the low and high halves of the product key and adds
' one-byte XOR checksums of the licensee text, processor name, system product name and first
' Ethernet MAC address. It then writes the product and both 4-byte halves as decimal digits.
' Verify accepts an exact match with a freshly built code, or else a looser match on product, key,
' licensee and system name, so a changed processor or network adapter alone does not reject a
' code.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Globalization
Imports Microsoft.Win32
Imports System.ComponentModel

Friend NotInheritable Class RCode

    Private Sub New()
    End Sub

#Region "Code"

    ''' <summary>
    ''' Processor name from the registry, or empty text when the key or value is missing.
    ''' </summary>
    Private Shared ReadOnly Property Processor() As String
        Get
            Dim result As String
            result = CType(Registry.GetValue("HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\CentralProcessor\0", _
                          "ProcessorNameString", ""), String)
            If result Is Nothing Then result = String.Empty
            Return result
        End Get
    End Property

    Private Shared ReadOnly Property System() As String
        Get
            Dim result As String
            result = CType(Registry.GetValue("HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\BIOS", _
                                  "SystemProductName", ""), String)
            If result Is Nothing Then result = String.Empty
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Address bytes of the first Ethernet-type interface in enumeration order. Returns Nothing
    ''' when enumeration fails or no such interface exists, and CalcCRC turns Nothing into 0.
    ''' </summary>
    Private Shared ReadOnly Property MacAddress() As Byte()
        Get
            Dim addr As Net.NetworkInformation.PhysicalAddress
            Dim interfaces() As Net.NetworkInformation.NetworkInterface
            Try
                interfaces = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            Catch ex As Net.NetworkInformation.NetworkInformationException
                Return Nothing
            End Try
            If interfaces Is Nothing Then Return Nothing
            If interfaces.Length < 1 Then Return Nothing
            For Each adapter As Net.NetworkInformation.NetworkInterface In interfaces
                If adapter.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Ethernet Then
                    addr = adapter.GetPhysicalAddress()
                    Return addr.GetAddressBytes()
                End If
            Next adapter
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Byte layout in BitConverter order: bytes 0–1 and 4–5 come from the key, 2 is the licensee, 3
    ''' the processor, 6 the system name and 7 the MAC. The product becomes 3 digits and each 4-byte
    ''' half becomes 10 digits, 23 in all.
    ''' </summary>
    Friend Shared Function Code(ByVal productCode As String, ByVal Licensee As String) As String
        Dim p As PCode = New PCode(productCode)
        Dim bytes() As Byte = BitConverter.GetBytes(p.Key)
        Dim crc() As Byte = New [Byte](7) {}
        crc(0) = bytes(0)
        crc(1) = bytes(1)
        crc(2) = CalcCRC(Licensee)
        crc(3) = CalcCRC(Processor)
        crc(4) = bytes(2)
        crc(5) = bytes(3)
        crc(6) = CalcCRC(System)
        crc(7) = CalcCRC(MacAddress)
        Dim p1 As String = p.Product.ToString(CultureInfo.InvariantCulture).PadLeft(3, "0"c)
        Dim p2 As String = BitConverter.ToUInt32(crc, 0).ToString(CultureInfo.InvariantCulture).PadLeft(10, "0"c)
        Dim p3 As String = BitConverter.ToUInt32(crc, 4).ToString(CultureInfo.InvariantCulture).PadLeft(10, "0"c)
        ' Dashes are inserted from the right so the earlier positions stay valid, giving groups of
        ' 5-5-5-5-3 digits.
        Return (p1 & p2 & p3).Insert(20, "-").Insert(15, "-").Insert(10, "-").Insert(5, "-")
    End Function

#End Region

#Region "Verify"

    Public Shared Function Verify(ByVal productCode As String, ByVal regCode As String, ByVal Licensee As String) As Boolean
        Try
            If Code(productCode, Licensee) = regCode Then Return True

            ' Fallback path: parse the dashless digits back into the product and two halves,
            ' rebuild the key from bytes 0–1 of each half, and keep byte 2 of each. Code filled
            ' those bytes with the licensee and system name checksums.
            regCode = regCode.Replace("-", "")
            Dim p1 As Byte = Byte.Parse(regCode.Substring(0, 3), CultureInfo.InvariantCulture)
            Dim p2 As UInt32 = UInt32.Parse(regCode.Substring(3, 10), CultureInfo.InvariantCulture)
            Dim p3 As UInt32 = UInt32.Parse(regCode.Substring(13, 10), CultureInfo.InvariantCulture)
            Dim bytes1() As Byte = BitConverter.GetBytes(p2)
            Dim bytes2() As Byte = BitConverter.GetBytes(p3)
            Dim x1 As Byte = bytes1(2), x2 As Byte = bytes2(2)
            bytes1(2) = bytes2(0)
            bytes1(3) = bytes2(1)
            Dim result As UInt32 = BitConverter.ToUInt32(bytes1, 0)

            Dim p As PCode = New PCode(productCode)
            Dim res As Integer = 0
            If p1 = p.Product Then res = res Or 1
            If result = p.Key Then res = res Or 2
            If x1 = CalcCRC(Licensee) Then res = res Or 4
            If x2 = CalcCRC(System) Then res = res Or 8
            ' Each matching part sets one bit, and all four must match, giving 15.
            If res = (1 Or 2 Or 4 Or 8) Then Return True
        Catch ex As ArgumentException
        Catch ex As NullReferenceException
        Catch ex As InvalidCastException
        End Try
        Return False
    End Function

#End Region

#Region "Hash"

    ''' <summary>
    ''' XOR of the ASCII bytes with spaces removed, so "A  B" and "AB" give the same byte (0x41 Xor
    ''' 0x42 = 0x03). Nothing gives 0.
    ''' </summary>
    Private Overloads Shared Function CalcCRC(ByVal s As String) As Byte
        Dim data() As Byte
        Dim crc As Byte = 0
        If s Is Nothing Then Return crc
        data = Encoding.ASCII.GetBytes(s.Replace(" ", ""))
        For i As Integer = 0 To data.Length - 1
            crc = crc Xor data(i)
        Next i
        Return crc
    End Function

    ''' <summary>
    ''' Same XOR over raw bytes; Nothing gives 0.
    ''' </summary>
    Private Overloads Shared Function CalcCRC(ByVal bytes() As Byte) As Byte
        Dim crc As Byte = 0
        If bytes Is Nothing Then Return crc
        For i As Integer = 0 To bytes.Length - 1
            crc = crc Xor bytes(i)
        Next i
        Return crc
    End Function

#End Region

End Class
