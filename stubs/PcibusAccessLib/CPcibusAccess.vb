' Stand-in for the PCI bus access library and the machine's PCI hardware, which WinROM cannot
' reach here. Every instance works on one simulated machine, read once from a plain text machine
' file: the file named by the environment variable PCIBUS_MACHINE, else machine.txt beside this
' DLL (its format is described at the top of that file). Config space is 256 bytes per device,
' function 0 only; a device not in the file reads all ones and ignores writes. Memory dwords not
' in the file read 0. Each TI device keeps a 256-byte EEPROM, behind its EEPROM registers or on
' two lines (SerialEEPROM.vb).
Imports System.IO

Public Class CPcibusAccess

    Private Shared Devices As Dictionary(Of Integer, SimDevice)
    Private Shared Memory As New Dictionary(Of UInteger, UInteger)

    Public Sub New()
        If Devices Is Nothing Then LoadMachine()
    End Sub

    Private Shared Sub LoadMachine()
        Dim MachineFile As String = Environment.GetEnvironmentVariable("PCIBUS_MACHINE")
        If String.IsNullOrEmpty(MachineFile) Then
            MachineFile = Path.Combine(Path.GetDirectoryName(GetType(CPcibusAccess).Assembly.Location), "machine.txt")
        End If
        Devices = New Dictionary(Of Integer, SimDevice)
        Dim Current As SimDevice = Nothing
        For Each Line As String In File.ReadAllLines(MachineFile)
            Dim Words() As String = Line.Split("#"c)(0).Split(New Char() {" "c, ChrW(9)}, StringSplitOptions.RemoveEmptyEntries)
            If Words.Length = 0 Then Continue For
            Select Case Words(0).ToLower
                Case "device"
                    Current = New SimDevice(Words(4).ToLower)
                    BitConverter.GetBytes(Convert.ToUInt32(Words(3), 16)).CopyTo(Current.Config, 0)
                    Devices(Key(Convert.ToByte(Words(1), 16), Convert.ToByte(Words(2), 16))) = Current
                Case "config"
                    HexBytes(Words).CopyTo(Current.Config, Convert.ToByte(Words(1), 16))
                Case "fixed"
                    Current.Fixed.Add(Convert.ToByte(Words(1), 16))
                Case "eeprom"
                    HexBytes(Words).CopyTo(Current.EEPROM, Convert.ToByte(Words(1), 16))
                Case "mem"
                    Memory(Convert.ToUInt32(Words(1), 16)) = Convert.ToUInt32(Words(2), 16)
            End Select
        Next
    End Sub

    Private Shared Function HexBytes(ByVal Words() As String) As Byte()
        Return Array.ConvertAll(Words.Skip(2).ToArray, Function(W) Convert.ToByte(W, 16))
    End Function

    Private Shared Function Key(ByVal Bus As Byte, ByVal Dev As Byte) As Integer
        Return Bus * 32 + Dev
    End Function

    Private Shared Function Find(ByVal Bus As Byte, ByVal Dev As Byte, ByVal Func As Byte) As SimDevice
        Dim Device As SimDevice = Nothing
        If Func = 0 Then Devices.TryGetValue(Key(Bus, Dev), Device)
        Return Device
    End Function

    Public Sub ReadPciByte(ByVal Bus As Byte, ByVal Dev As Byte, ByVal Func As Byte, ByVal Offset As Byte, ByRef Data As Byte)
        Dim Device As SimDevice = Find(Bus, Dev, Func)
        Data = If(Device Is Nothing, &HFF, Device.ReadConfig(Offset))
    End Sub

    Public Sub ReadPciDword(ByVal Bus As Byte, ByVal Dev As Byte, ByVal Func As Byte, ByVal Offset As Byte, ByRef Data As UInteger)
        Dim Device As SimDevice = Find(Bus, Dev, Func)
        Data = If(Device Is Nothing, &HFFFFFFFFUI, BitConverter.ToUInt32(Device.Config, Offset))
    End Sub

    Public Sub WritePciByte(ByVal Bus As Byte, ByVal Dev As Byte, ByVal Func As Byte, ByVal Offset As Byte, ByVal Data As Byte)
        Dim Device As SimDevice = Find(Bus, Dev, Func)
        If Device Is Nothing OrElse Device.Fixed.Contains(Offset) Then Exit Sub
        Device.Config(Offset) = Data
        Device.Written(Offset, 1)
    End Sub

    Public Sub WritePciDword(ByVal Bus As Byte, ByVal Dev As Byte, ByVal Func As Byte, ByVal Offset As Byte, ByVal Data As UInteger)
        Dim Device As SimDevice = Find(Bus, Dev, Func)
        If Device Is Nothing Then Exit Sub
        BitConverter.GetBytes(Data).CopyTo(Device.Config, Offset)
        Device.Written(Offset, 4)
    End Sub

    Public Sub ReadMemDword(ByVal Address As UInteger, ByRef Data As UInteger)
        Data = 0
        Memory.TryGetValue(Address, Data)
    End Sub

End Class

''' <summary>
''' One device of the simulated machine: its config space, the EEPROM behind it and how the two
''' are wired ("registers", "gpio", "1394", "4410", or "none").
''' </summary>
Friend Class SimDevice

    Public Config(255) As Byte
    Public EEPROM(255) As Byte
    Public Wiring As String
    ''' <summary>
    ''' Config bytes that ignore byte writes.
    ''' </summary>
    Public Fixed As New List(Of Byte)
    Private Lines As SerialEEPROM
    ''' <summary>
    ''' Runs from a command to the EEPROM registers until the command ends.
    ''' </summary>
    Private Command As New Stopwatch

    Public Sub New(ByVal WiringName As String)
        Wiring = WiringName
        For i As Integer = 0 To 255
            EEPROM(i) = &HFF
        Next
        Lines = New SerialEEPROM(EEPROM)
    End Sub

    ''' <summary>
    ''' A command to the EEPROM registers keeps them busy for 2 ms, or until 0xB3 has been read once
    ''' with busy set.
    ''' </summary>
    Private Function Busy() As Boolean
        Return Command.IsRunning AndAlso Command.ElapsedMilliseconds < 2
    End Function

    ''' <summary>
    ''' 0xB3 shows busy in bit 5 (0x20) with the EEPROM registers. The data line reads back in bit 0
    ''' of 0x8A (GPIO) or 0xFE (1394 lines), and as 07 (high) or 05 (low) at 0xAC (4410 lines).
    ''' </summary>
    Public Function ReadConfig(ByVal Offset As Byte) As Byte
        If Wiring = "registers" AndAlso Offset = &HB3 Then
            Dim WasBusy As Boolean = Busy()
            Command.Reset()
            Return (Config(Offset) And &HDF) Or If(WasBusy, &H20, 0)
        ElseIf (Wiring = "gpio" AndAlso Offset = &H8A) OrElse (Wiring = "1394" AndAlso Offset = &HFE) Then
            Return (Config(Offset) And &HFE) Or If(Lines.Data, 1, 0)
        ElseIf Wiring = "4410" AndAlso Offset = &HAC Then
            Return If(Lines.Data, 7, 5)
        End If
        Return Config(Offset)
    End Function

    ''' <summary>
    ''' Called after Length bytes from Offset were written. The EEPROM registers: 0xB1 holds the
    ''' EEPROM address and 0xB0 the data; A1 written to 0xB2 loads the byte, A0 stores it, and a
    ''' command written while busy is lost. The lines (1 = high): GPIO data in bit 0 and clock in
    ''' bit 1 of 0x8B; 1394 data in bit 0 of 0xFE and clock in bit 0 of 0xFF; 4410 data pulled low
    ''' by 0x10 and clock by 0x10000 in the dword at 0x8C.
    ''' </summary>
    Public Sub Written(ByVal Offset As Byte, ByVal Length As Integer)
        Select Case Wiring
            Case "registers"
                If Not Covers(Offset, Length, &HB2) OrElse Busy() Then Exit Sub
                Select Case Config(&HB2)
                    Case &HA1
                        Config(&HB0) = EEPROM(Config(&HB1))
                    Case &HA0
                        EEPROM(Config(&HB1)) = Config(&HB0)
                End Select
                Command.Restart()
            Case "gpio"
                If Covers(Offset, Length, &H8B) Then Lines.Drive((Config(&H8B) And 1) = 1, (Config(&H8B) And 2) = 2)
            Case "1394"
                If Covers(Offset, Length, &HFE) Then Lines.Drive((Config(&HFE) And 1) = 1, Lines.HostClock)
                If Covers(Offset, Length, &HFF) Then Lines.Drive(Lines.HostData, (Config(&HFF) And 1) = 1)
            Case "4410"
                Dim Pins As UInteger = BitConverter.ToUInt32(Config, &H8C)
                If Covers(Offset, Length, &H8C) OrElse Covers(Offset, Length, &H8E) Then Lines.Drive((Pins And &H10) = 0, (Pins And &H10000) = 0)
        End Select
    End Sub

    Private Shared Function Covers(ByVal Offset As Byte, ByVal Length As Integer, ByVal Register As Byte) As Boolean
        Return Offset <= Register AndAlso Register < Offset + Length
    End Function

End Class
