Imports System.IO
Imports WinROM.Tests.Machine

''' <summary>
''' The rules, branches and error paths that WinROM's jobs rest on.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' An EEPROM whose Stuck addresses keep their bytes, as a write-protected or failing part does.
    ''' </summary>
    Private Class StuckEEPROM
        Inherits EEPROMObject

        ''' <summary>
        ''' The bytes start at 0. Stuck must be set before the first WriteByte, because Contains is
        ''' called on it.
        ''' </summary>
        Public Bytes(255) As Byte
        Public Stuck As Byte()

        Public Overrides Sub WriteByte(ByVal ADDR As Byte, ByVal DATA As Byte)
            ' A write to a stuck address is dropped silently, so only a read-back after it can
            ' show the mismatch.
            If Not Stuck.Contains(ADDR) Then Bytes(ADDR) = DATA
        End Sub

        Public Overrides Function ReadByte(ByVal ADDR As Byte) As Byte
            Return Bytes(ADDR)
        End Function
    End Class

    <Test>
    Public Sub DeviceIDsGiveTheirKindAndName()
        ' The lookup is case-sensitive: "ac46104c" gives UNKNOWN, while "AC46104C" gives
        ' PCI_CARDBUS.
        Assert.AreEqual(New Integer() {EEPROMType.PCI_CARDBUS, EEPROMType.PCI_CARDBUS_GPIO, EEPROMType.PCI_1394, EEPROMType.PCI4410, EEPROMType.UNKNOWN, EEPROMType.UNKNOWN, EEPROMType.PCI_CARDBUS},
                        {GetEEPROMType("AC46104C"), GetEEPROMType("AC52104C"), GetEEPROMType("8235104C"), GetEEPROMType("AC41104C"), GetEEPROMType("AC60104C"), GetEEPROMType("ac46104c"), GetEEPROMType("AC35104C")})
        ' 8235104C is named XIO2x00 here, while GetEEPROMType gives it PCI_1394.
        Assert.AreEqual({"PCI 4520", "XIO2x00", "Unknown", "Unknown"}, {DevIDLookup("AC46104C"), DevIDLookup("8235104C"), DevIDLookup("AC60104C"), DevIDLookup("ac46104c")})
    End Sub

    <Test>
    Public Sub ClassCodeGivesTheIconType()
        ' The last case, class 8, falls to icon type 0.
        Assert.AreEqual({1, 2, 6, 0}, {Get_Icon_Type(1, 0), Get_Icon_Type(7, 0), Get_Icon_Type(4, 0), Get_Icon_Type(8, 0)})
    End Sub

    <Test>
    Public Sub SPDIsUsedSetResetOrRefused()
        Dim PCI As New PcibusAccessLib.CPcibusAccess
        Dim Status As Byte
        PCI.ReadPciByte(2, 0, 0, &HB3, Status)
        Assert.AreEqual(&H9, Status, "SPD reset by the scan from 01, the other bits kept")
        ' Clearing 0xB3 first means the value read after the constructor is what the constructor
        ' itself wrote: 0x08, which is the scan's 0x09 without bit 0.
        PCI.WritePciByte(2, 0, 0, &HB3, &H0)
        Dim Device As New GenericCardBusEEPROM(2, 0)
        PCI.ReadPciByte(2, 0, 0, &HB3, Status)
        Assert.AreEqual({True, True, &H8}, {Device.EEPROM, Device.isSPDResettable, Status}, "SPD reset")

        Device = New GenericCardBusEEPROM(1, 0)
        Assert.AreEqual({True, Color.DarkGreen}, {Device.EEPROM, Device.ForeColor}, "SPD set")

        Device = New GenericCardBusEEPROM(3, 0)
        ' Bus 3 keeps its SPD, so the device is refused and shown as PCI 1420 (SPD) with image 3.
        Assert.AreEqual({False, False, "PCI 1420 (SPD)", 3}, {Device.EEPROM, Device.isSPDResettable, Device.Text, Device.ImageIndex}, "not resettable")
    End Sub

    <Test>
    Public Sub ProgramFromFileRefusesABadLineAndAnUnusableDevice()
        Dim DataFile As String = Path.Combine(Path.GetTempPath, "WinROM bad line.txt")
        File.WriteAllText(DataFile, "30" & vbTab & "11" & vbCrLf & "31" & vbTab & "22" & vbCrLf & "32" & vbTab & "100" & vbCrLf)
        Dim Device As EEPROMObject = Node(2)
        Dim Before As Byte = Device.ReadByte(&H30)
        FRM.TreeView1.SelectedNode = Device
        Using Dialogs As New Answers(DataFile, "Yes")
            FRM.MenuItem2.PerformClick()
            Assert.AreEqual("Programming data source file error in line 3." & vbCrLf & "            Programming aborted.", Dialogs.Said.Last)
        End Using
        Assert.AreEqual(Before, Device.ReadByte(&H30))

        FRM.TreeView1.SelectedNode = Node(3)
        Using Dialogs As New Answers()
            FRM.MenuItem2.PerformClick()
            ' For an unusable node, this is the only dialog: no file dialog opens.
            Assert.AreEqual({"Please select a valid device."}, Dialogs.Said)
        End Using
    End Sub

    <Test>
    Public Sub WriteStopsOnWriteProtectAndAsksOnAMismatch()
        Dim Device As New StuckEEPROM With {.Stuck = {&HFF}}
        Using Dialogs As New Answers()
            ' Sticking only 0xFF is enough for WriteEntireEEPROM to report write protection and
            ' write nothing, so 0x10 stays 0.
            Device.WriteEntireEEPROM(Entries(&H10, &H1))
            Assert.AreEqual({"Write to device failed. Ensure EEPROM is not write protected."}, Dialogs.Said)
        End Using
        Assert.AreEqual(0, Device.Bytes(&H10))

        Device.Stuck = {&H20}
        ' "No" declines the repair and "OK" closes the skip notice. "Cancel" on the second
        ' mismatch at 0x20 aborts the verify.
        Using Dialogs As New Answers("No", "OK", "Cancel")
            Device.WriteEntireEEPROM(Entries(&H20, &H1, &H21, &H2, &H20, &H3))
            Assert.AreEqual({"Verify Failed @ Address 0x20. Attempt Repair?", "Skipping Address 0x20", "Verify Failed @ Address 0x20. Attempt Repair?", "EEPROM verification aborted."}, Dialogs.Said)
        End Using
        ' 0x21 lies between the two failures, so its byte is still written.
        Assert.AreEqual(2, Device.Bytes(&H21))
    End Sub

    <Test>
    Public Sub EditRefusesAnythingButAHexByte()
        Dim Device As EEPROMObject = Node(2)
        Device.PopulateLV()
        Dim View As DataView = LastView()
        Dim Before As Byte = Device.ReadByte(0)
        ' "1G" fails the hex parse and OK closes the error. The empty reply then cancels the
        ' second input box, so only three dialogs open and nothing is written.
        Using Dialogs As New Answers("1G", "OK", "")
            Raise(View.ListView1, "OnDoubleClick", EventArgs.Empty)
            Raise(View.ListView1, "OnDoubleClick", EventArgs.Empty)
            Assert.AreEqual("""1G"" is not a hex byte (00 to FF).", Dialogs.Said(1))
            Assert.AreEqual(3, Dialogs.Said.Count)
        End Using
        Assert.AreEqual(Before, Device.ReadByte(0))
    End Sub

End Class
