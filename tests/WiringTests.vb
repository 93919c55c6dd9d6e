Imports WinROM.Tests.Machine

''' <summary>
''' The EEPROM on two lines (GPIO, 1394 and 4410 wirings), through the device classes as the scan
''' creates them.
''' </summary>
Public Class WiringTests

    <TestCase(9, &H20, 5)>
    <TestCase(11, &H30, 7)>
    <TestCase(13, &H40, 11)>
    Public Sub DumpAndProgramOverTheLines(ByVal Bus As Integer, ByVal Seed As Integer, ByVal Stride As Integer)
        Dim Device As EEPROMObject = Node(Bus)
        Device.ReadEntireEEPROM()
        For Address As Integer = 0 To 255
            ' And &HFF wraps the sum to one byte: with Seed &H40 and Stride 11, address 60 gives
            ' 724, which reads as 212.
            Assert.AreEqual((Seed + Address * Stride) And &HFF, Device.EEPROMData(Address), "address " & Address)
        Next
        Using Dialogs As New Answers()
            ' Arguments pair as address then value, so &H5A goes to 0, &HC3 to &H80 and &H1 to
            ' &HFF, which the last assertion reads back.
            Device.WriteEntireEEPROM(Entries(0, &H5A, &H80, &HC3, &HFF, &H1))
            Assert.IsEmpty(Dialogs.Said)
        End Using
        Assert.AreEqual({&H5A, &HC3, &H1}, {Device.ReadByte(0), Device.ReadByte(&H80), Device.ReadByte(&HFF)})
    End Sub

    <Test>
    Public Sub LinesWithoutAnEEPROMAreRed()
        ' Buses 10 and 12 sit between the seeded buses and are expected to report no EEPROM.
        For Each Device As EEPROMObject In {Node(10), Node(12)}
            Assert.AreEqual({False, Color.Red, 3}, {Device.EEPROM, Device.ForeColor, Device.ImageIndex})
            StringAssert.EndsWith(" (SPD)", Device.Text)
        Next
    End Sub

End Class
