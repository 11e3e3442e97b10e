' Part of the 1-Wire stand-in (see StandIn.vb): the simulated bus and its devices. Every answer is
' computed from the device's state as the bus file sets it and the master's commands change it.
Imports System.Globalization

' A device on the bus. After it is selected, Exchange takes each byte the master writes and
' returns what the device drives in that slot (FF when it drives nothing); the bus reads back
' the two ANDed, as on the open-drain wire.
Public MustInherit Class Device
    Public Rom As String
    Public Pages As New List(Of Byte())
    Public Records As New Dictionary(Of Integer, String)
    Protected Command As Integer = -1
    Protected Pos As Integer

    Public Overridable Sub Setup(ByVal key As String, ByVal value As String)
        If key = "pages" Then
            Dim all() As Byte = FromHex(value)
            For i As Integer = 0 To all.Length - 1 Step 32
                Pages.Add(all.Skip(i).Take(32).ToArray())
            Next
        End If
    End Sub

    Public Sub Reset()
        Command = -1
    End Sub

    Public Function Exchange(ByVal b As Byte) As Byte
        If Command < 0 Then
            Command = b
            Pos = 0
            Begin()
            Return &HFF
        End If
        Pos += 1
        Return Slot(b)
    End Function

    Protected Overridable Sub Begin()
    End Sub

    Protected Overridable Function Slot(ByVal b As Byte) As Byte
        Return &HFF
    End Function

    Public Overridable Function FileRecord(ByVal n As Integer) As String
        If Records.ContainsKey(n) Then Return Records(n)
        Return Nothing
    End Function

    Public Shared Function FromHex(ByVal hex As String) As Byte()
        Return Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
    End Function

    Public Shared Function ToHex(ByVal bytes As IEnumerable(Of Byte)) As String
        Return String.Concat(bytes.Select(Function(b) b.ToString("X2")))
    End Function

    Public Shared Function Num(ByVal value As Decimal) As String
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function
End Class

' A temperature sensor: 44 converts into the scratchpad, BE reads it.
Public MustInherit Class Thermometer
    Inherits Device
    Public Temperature As Decimal
    Protected sp() As Byte

    Public Overrides Sub Setup(ByVal key As String, ByVal value As String)
        If key = "temperature" Then Temperature = Decimal.Parse(value, CultureInfo.InvariantCulture)
    End Sub

    Protected Overrides Sub Begin()
        If Command = &H44 Then Convert()
    End Sub

    Protected MustOverride Sub Convert()

    Protected Overrides Function Slot(ByVal b As Byte) As Byte
        If Command = &HBE AndAlso Pos <= 9 Then Return sp(Pos - 1)
        Return &HFF
    End Function
End Class

' Family 10. The 9-bit reading is T rounded to half a degree; COUNT_REMAIN holds the rest as
' T = TEMP_READ - 0.25 + (COUNT_PER_C - COUNT_REMAIN) / COUNT_PER_C with COUNT_PER_C 16.
Public Class DS18S20
    Inherits Thermometer

    Public Sub New()
        sp = New Byte() {&HAA, 0, &H4B, &H46, &HFF, &HFF, &HC, &H10, &HFF}
    End Sub

    Protected Overrides Sub Convert()
        Dim half As Integer = CInt(Math.Floor(Temperature * 2 + 0.5D))
        sp(0) = CByte(half And &HFF)
        sp(1) = CByte(If(half < 0, &HFF, 0))
        sp(6) = CByte(Math.Round(16 - (Temperature + 0.25D - (half >> 1)) * 16))
    End Sub

    ' What an HA7Net reads: a conversion, then the scratchpad decoded by the rule above.
    Public Function Read() As Decimal
        Convert()
        Dim half As Integer = CInt(If(sp(1) = 0, sp(0), sp(0) - 256))
        Return (half >> 1) - 0.25D + (16 - sp(6)) / 16D
    End Function
End Class

' Family 28: 16-bit two's complement reading in 1/16 degree, lower bits dropped below 12 bits.
Public Class DS18B20
    Inherits Thermometer

    ' Power-on scratchpad: 85 C, TH, TL, 12 bits.
    Public Sub New()
        sp = New Byte() {&H50, &H5, &H4B, &H46, &H7F, &HFF, &HC, &H10, &HFF}
    End Sub

    Protected Overrides Sub Convert()
        Dim raw As Integer = CInt(Math.Floor(Temperature * 16)) And Not ((1 << (12 - Resolution)) - 1)
        sp(0) = CByte(raw And &HFF)
        sp(1) = CByte((raw >> 8) And &HFF)
    End Sub

    Public Property Resolution As Integer
        Get
            Return ((sp(4) >> 5) And 3) + 9
        End Get
        Set(ByVal value As Integer)
            sp(4) = CByte(((value - 9) << 5) Or &H1F)
        End Set
    End Property

    Protected Overrides Function Slot(ByVal b As Byte) As Byte
        If Command = &H4E AndAlso Pos <= 3 Then sp(Pos + 1) = b
        Return MyBase.Slot(b)
    End Function

    Public Function Read(ByVal res As Integer) As Decimal
        Resolution = res
        Convert()
        Return CShort(sp(1) * 256 + sp(0) - If(sp(1) > 127, 65536, 0)) / 16D
    End Function
End Class

' Family 12: four memory pages, eight status bytes and channel access to the PIO module of a
' PELLELIX analog output or probe behind it.
Public Class DS2406
    Inherits Device
    Private status() As Byte = Enumerable.Repeat(CByte(&HFF), 8).ToArray()
    Private info As Byte
    Private value As Integer
    Private raw As Integer
    Private control As Byte
    Private statusAddress As Integer
    Private dataCount, crcLeft, readCount, crc As Integer
    Private written As New List(Of Byte)

    Public Overrides Sub Setup(ByVal key As String, ByVal v As String)
        MyBase.Setup(key, v)
        If key = "info" Then info = Convert.ToByte(v, 16)
        If key = "raw" Then raw = CInt(v)
    End Sub

    Protected Overrides Function Slot(ByVal b As Byte) As Byte
        If Pos = 1 Then statusAddress = b And 7
        Select Case Command
            Case &HAA
                If Pos >= 3 AndAlso statusAddress + Pos - 3 < 8 Then Return status(statusAddress + Pos - 3)
            Case &H55
                If Pos = 3 Then status(statusAddress) = b
                If Pos > 3 Then Return status(statusAddress)
            Case &HF5
                Return ChannelAccess(b)
        End Select
        Return &HFF
    End Function

    ' The CRC16 runs over the command and every byte on the wire up to each CRC pair, which the
    ' device sends inverted, low byte first; the next CRC starts from 0.
    Private Function ChannelAccess(ByVal b As Byte) As Byte
        If Pos = 1 Then
            control = b
            If (b And &H80) <> 0 Then info = info And &HCF
            dataCount = 0 : crcLeft = 0 : readCount = 0
            written.Clear()
            crc = Crc16(&HF5, 0)
        End If
        If crcLeft > 0 Then
            crcLeft -= 1
            Dim half As Byte = CByte((Not crc >> (8 - 8 * crcLeft)) And &HFF)
            If crcLeft = 0 Then crc = 0
            Return half
        End If
        Dim r As Byte = If(Pos = 3, info, If(Pos < 3, CByte(&HFF), DataSlot(b)))
        crc = Crc16(b And r, crc)
        Return r
    End Function

    Private Function DataSlot(ByVal b As Byte) As Byte
        dataCount += 1
        Dim readInitially As Boolean = (control And &H40) <> 0
        Dim isRead As Boolean = If((control And &H20) <> 0, (dataCount Mod 2 = 1) = readInitially, readInitially)
        Dim crcMode As Integer = control And 3
        If crcMode = 1 OrElse (crcMode = 2 AndAlso dataCount Mod 8 = 0) OrElse (crcMode = 3 AndAlso dataCount Mod 32 = 0) Then crcLeft = 2
        If Not isRead Then
            written.Add(b)
            ' 05, three FF, then the value low and high and a check byte.
            If written.Count = 6 AndAlso written(0) = &H5 Then value = written(4) Or (CInt(written(5)) << 8)
            Return &HFF
        End If
        readCount += 1
        If written.Count = 0 OrElse readCount < 3 Then Return &HFF
        Select Case written(0)
            Case &HFB
                Return CByte(If(readCount = 3, value And &HFF, (value >> 8) And &HFF))
            Case &HFE
                ' The 12-bit reading, inverted and least significant bit first, as the probe sends it.
                Return CByte(If(readCount = 3, Not Reverse(raw >> 4, 8) And &HFF, (Not Reverse(raw And &HF, 4) And &HF) Or &HF0))
        End Select
        Return &HFF
    End Function

    Private Shared Function Crc16(ByVal b As Integer, ByVal crc As Integer) As Integer
        crc = crc Xor b
        For i As Integer = 1 To 8
            crc = If((crc And 1) <> 0, (crc >> 1) Xor &HA001, crc >> 1)
        Next
        Return crc
    End Function

    Private Shared Function Reverse(ByVal x As Integer, ByVal bits As Integer) As Integer
        Dim r As Integer = 0
        For i As Integer = 0 To bits - 1
            r = (r << 1) Or ((x >> i) And 1)
        Next
        Return r
    End Function
End Class

' Family 1D: 512 bytes of memory, a 32-byte scratchpad and a counter for each page. File record 2
' holds the counters of pages 14 and 15, eight hex digits each, high first.
Public Class DS2423
    Inherits Device
    Private memory(511) As Byte
    Private scratch(31) As Byte
    Private counters(15) As Long
    Private ta As Integer
    Private es As Byte

    Public Overrides Sub Setup(ByVal key As String, ByVal value As String)
        If key.StartsWith("counter") Then counters(CInt(key.Substring(7))) = CLng(value)
    End Sub

    Public Overrides Function FileRecord(ByVal n As Integer) As String
        If n = 2 AndAlso Not Records.ContainsKey(2) Then Return counters(14).ToString("X8") & counters(15).ToString("X8")
        Return MyBase.FileRecord(n)
    End Function

    Protected Overrides Function Slot(ByVal b As Byte) As Byte
        If Pos = 1 AndAlso Command <> &HAA Then ta = b
        If Pos = 2 AndAlso Command <> &HAA Then ta = ta Or (CInt(b) << 8)
        Dim k As Integer = Pos - 3
        Select Case Command
            Case &HF
                If k >= 0 AndAlso (ta And 31) + k < 32 Then
                    scratch((ta And 31) + k) = b
                    es = CByte((ta And 31) + k)
                End If
            Case &HAA
                If Pos = 1 Then Return CByte(ta And &HFF)
                If Pos = 2 Then Return CByte(ta >> 8)
                If Pos = 3 Then Return es
                If (ta And 31) + k - 1 < 32 Then Return scratch((ta And 31) + k - 1)
            Case &H5A
                If Pos = 3 Then
                    For i As Integer = ta And 31 To es And 31
                        memory((ta And &H1E0) + i) = scratch(i)
                    Next
                End If
            Case &HF0
                If k >= 0 AndAlso ta + k < 512 Then Return memory(ta + k)
            Case &HA5
                Dim rest As Integer = 32 - (ta And 31)
                If k >= 0 AndAlso k < rest Then Return memory(ta + k)
                k -= rest
                If k >= 0 AndAlso k < 4 Then Return CByte((counters(ta >> 5) >> (8 * k)) And &HFF)
                If k >= 4 AndAlso k < 8 Then Return 0
        End Select
        Return &HFF
    End Function
End Class

' Family 26: temperature, VDD and VAD; page 0 is the configuration byte, the temperature
' (1/32 degree, shifted left by three) and the voltage (10 mV), low bytes first.
Public Class DS2438
    Inherits Device
    Private Temperature, VDD, VAD As Decimal
    Private memory()() As Byte = Enumerable.Range(0, 8).Select(Function(i) New Byte(7) {}).ToArray()
    Private scratch()() As Byte = Enumerable.Range(0, 8).Select(Function(i) New Byte(7) {}).ToArray()
    Private page As Integer

    Public Sub New()
        memory(0)(0) = &HF
        scratch(0)(0) = &HF
    End Sub

    Public Overrides Sub Setup(ByVal key As String, ByVal value As String)
        Dim v As Decimal = Decimal.Parse(value, CultureInfo.InvariantCulture)
        If key = "temperature" Then Temperature = v
        If key = "vdd" Then VDD = v
        If key = "vad" Then VAD = v
    End Sub

    Protected Overrides Sub Begin()
        Dim reading As Integer
        If Command = &H44 Then
            reading = CInt(Math.Round(Temperature * 32)) << 3
            memory(0)(1) = CByte(reading And &HFF)
            memory(0)(2) = CByte((reading >> 8) And &HFF)
        ElseIf Command = &HB4 Then
            ' The AD bit of the configuration picks VDD, else VAD.
            reading = CInt(Math.Round(If((memory(0)(0) And 8) <> 0, VDD, VAD) * 100))
            memory(0)(3) = CByte(reading And &HFF)
            memory(0)(4) = CByte(reading >> 8)
        End If
    End Sub

    Protected Overrides Function Slot(ByVal b As Byte) As Byte
        If Pos = 1 Then
            page = b And 7
            If Command = &HB8 Then scratch(page) = CType(memory(page).Clone(), Byte())
            If Command = &H48 Then memory(page) = CType(scratch(page).Clone(), Byte())
            Return &HFF
        End If
        If Pos - 2 < 8 Then
            If Command = &H4E Then
                scratch(page)(Pos - 2) = b
                ' The configuration byte of page 0 takes effect at once.
                If page = 0 AndAlso Pos = 2 Then memory(0)(0) = b
            End If
            If Command = &HBE Then Return scratch(page)(Pos - 2)
        End If
        Return &HFF
    End Function
End Class

' The bus: its devices and the one that is selected.
Public Class Bus
    Public Devices As New List(Of Device)
    Public Selected As Device
    Private lastAddressed As String = ""

    ' Each line: the device type, its ROM id, then key=value pairs. # starts a comment.
    Public Sub New(ByVal file As String)
        For Each line As String In IO.File.ReadAllLines(file)
            Dim parts() As String = line.Split("#"c)(0).Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length < 2 Then Continue For
            Dim d As Device = CType(Activator.CreateInstance(Type.GetType(parts(0))), Device)
            d.Rom = parts(1).ToUpperInvariant()
            For Each kv As String In parts.Skip(2)
                d.Setup(kv.Split("="c)(0).ToLowerInvariant(), kv.Split("="c)(1))
            Next
            Devices.Add(d)
        Next
    End Sub

    Public Function Find(ByVal rom As String) As Device
        Return Devices.FirstOrDefault(Function(d) d.Rom = rom.ToUpperInvariant())
    End Function

    Public Sub Reset()
        If Selected IsNot Nothing Then Selected.Reset()
        Selected = Nothing
    End Sub

    ' A reset, then Match ROM: the device answers from its next byte on.
    Public Function SelectDevice(ByVal rom As String) As Device
        Reset()
        lastAddressed = rom
        Selected = Find(rom)
        Return Selected
    End Function

    Public Function Reselect() As Device
        Return SelectDevice(lastAddressed)
    End Function

    Public Function WriteBlock(ByVal hex As String) As String
        Return Device.ToHex(Device.FromHex(hex).Select(Function(b) b And If(Selected Is Nothing, CByte(&HFF), Selected.Exchange(b))))
    End Function

    ' Family given as two hex digits, the last two of the ROM id; "" for every device.
    Public Function Search(ByVal family As String) As List(Of Device)
        Return Devices.Where(Function(d) family = "" OrElse d.Rom.EndsWith(family.ToUpperInvariant())).ToList()
    End Function
End Class
