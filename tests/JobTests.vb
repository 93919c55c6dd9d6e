Imports System.IO
Imports WinROM.Tests.Machine

''' <summary>
''' One test for each of WinROM's jobs, through Form1 and the device classes as the program joins
''' them, on the tests' machine file.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' Reads every column text of one row: the address with its leading space, the byte in hex,
    ''' then in binary. The row index is taken as the EEPROM address, just as DataView's
    ''' double-click handler takes Row.Index as ADDR.
    ''' </summary>
    Private Shared Function Cells(ByVal View As DataView, ByVal Address As Integer) As String()
        Return (From Cell As ListViewItem.ListViewSubItem In View.ListView1.Items(Address).SubItems Select Cell.Text).ToArray
    End Function

    <Test>
    Public Sub StartOpensTheMainWindowAndASecondCopyEnds()
        ' As the README starts it: Mono's runtime under the program's name, so that each copy
        ' finds the other by that name.
        Dim Folder As String = TestContext.CurrentContext.TestDirectory
        ' The copy overwrites any copy left by an earlier run, so this test can be run again in
        ' the same folder.
        File.Copy(Process.GetCurrentProcess.MainModule.FileName, Path.Combine(Folder, "WinROM"), True)
        ' UseShellExecute False starts the copied file itself, with WinROM.exe as its first
        ' argument and /NOTHANKS after it.
        Dim Start As New ProcessStartInfo(Path.Combine(Folder, "WinROM"), "WinROM.exe /NOTHANKS") With {.UseShellExecute = False, .WorkingDirectory = Folder}
        Using First As Process = Process.Start(Start)
            ' WaitForExit returns False only if the process is still running after 5 seconds, so
            ' the first copy must stay open for the second to find it.
            Assert.False(First.WaitForExit(5000), "the first copy ended")
            ' The same start info is used again, so the second copy runs under the same process
            ' name as the first.
            Using Second As Process = Process.Start(Start)
                Assert.True(Second.WaitForExit(10000), "the second copy went on running")
            End Using
            ' The first copy never ends by itself, so it is killed.
            First.Kill()
        End Using
    End Sub

    <Test>
    Public Sub ScanShowsEachTIDeviceByItsKind()
        ' Node(0) is Nothing because the tree has no "Bus: 00" node at all.
        Assert.AreEqual("CalteZa Controllers", FRM.TreeView1.Nodes(0).Text)
        Assert.IsNull(Node(0), "the non-TI device")
        Assert.AreEqual({"PCI 4520", "PCI 4451", "TSB12LV26", "PCI 4410"}, {Node(1).Text, Node(9).Text, Node(11).Text, Node(13).Text})
        Assert.AreEqual({GetType(GenericCardBusEEPROM), GetType(GPIOCardBusEEPROM), GetType(Generic1394EEPROM), GetType(PCI4410EEPROM)}, {Node(1).GetType, Node(9).GetType, Node(11).GetType, Node(13).GetType})
        Assert.AreEqual({GetType(GenericCardBusEEPROM), GetType(Generic1394EEPROM), GetType(TreeNode)}, {Node(6).GetType, Node(7).GetType, Node(8).GetType}, "unknown TI devices by class")
        ' DarkGreen marks a usable EEPROM. Red marks both the PCI 1420 (SPD) and the plain node.
        Assert.AreEqual({Color.DarkGreen, Color.Red, Color.Red}, {Node(1).ForeColor, Node(3).ForeColor, Node(8).ForeColor})
        Assert.AreEqual({"PCI 1420 (SPD)", "803B104C"}, {Node(3).Text, Node(8).Text})
    End Sub

    <Test>
    Public Sub DebugWindowShowsEachLineWithItsTime()
        ' The location is set before Show, and the assert below checks that the window opens
        ' exactly there.
        Debug_Window_Location = New Point(627, 475)
        DebugMode = True
        DebugFRM.Show()
        DBWrite("Probe line")
        ' DebugMode is cleared straight after the probe, so DBWrite calls in other tests do not go
        ' to the window.
        DebugMode = False
        Assert.AreEqual(New Point(627, 475), DebugFRM.Location)
        ' The last non-empty line is taken, because the box can end with an empty line. It must
        ' start with the time in brackets, as hh:mm:ss followed by a fraction.
        StringAssert.IsMatch("^\[\d\d:\d\d:\d\d\.\d+\] Probe line$", DebugFRM.RichTextBox1.Lines.Last(Function(Line) Line <> ""))
        DebugFRM.Hide()
    End Sub

    <Test>
    Public Sub DeviceMenuOnlyForUsableEEPROMNodes()
        FRM.TreeView1.SelectedNode = Node(3)
        Raise(FRM.ContextMenu1, "OnPopup", EventArgs.Empty)
        ' On the red SPD node, every item of the context menu is hidden. On Node(1), every item is
        ' shown.
        Assert.True(FRM.ContextMenu1.MenuItems.Cast(Of MenuItem).All(Function(Item) Not Item.Visible))
        FRM.TreeView1.SelectedNode = Node(1)
        Raise(FRM.ContextMenu1, "OnPopup", EventArgs.Empty)
        Assert.True(FRM.ContextMenu1.MenuItems.Cast(Of MenuItem).All(Function(Item) Item.Visible))

        Dim Child As TreeNode = Node(5)
        ' EnsureVisible makes Bounds real coordinates inside the tree. The +2 offset puts the
        ' click inside the node's label.
        Child.EnsureVisible()
        Using Dialogs As New Answers()
            ' With no replies queued, Answers presses OK on the one message this right-click
            ' raises.
            Raise(FRM.TreeView1, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, Child.Bounds.X + 2, Child.Bounds.Y + 2, 0))
            Assert.AreEqual("PCI Device ID: 8235104C", FRM.MenuItem5.Text)
            Assert.AreEqual({"This function must be programmed via the parent device (8231104C)."}, Dialogs.Said)
        End Using
    End Sub

    <Test>
    Public Sub ViewShowsTheEEPROMBytes()
        FRM.TreeView1.SelectedNode = Node(1)
        FRM.MenuItem1.PerformClick()
        Dim View As DataView = LastView()
        Assert.AreEqual("EEPROM Data (Bus: 1 Device: 0)", View.Text)
        Assert.AreEqual(256, View.ListView1.Items.Count)
        For Address As Integer = 0 To 255
            ' This is the pattern the tests' machine file gives bus 1. For example, address 0x55
            ' (85) gives 0x10 + 255 = 271, which is 0x0F after masking with 0xFF.
            Dim Value As Byte = (&H10 + Address * 3) And &HFF
            Assert.AreEqual({" " & Address.ToString("X2"), Value.ToString("X2"), Convert.ToString(Value, 2).PadLeft(8, "0"c)}, Cells(View, Address))
        Next
    End Sub

    <Test>
    Public Sub EditingARowWritesTheByte()
        Dim Device As EEPROMObject = Node(2)
        Device.PopulateLV()
        Dim View As DataView = LastView()
        ' The selection is cleared first, so that SelectedItems(0) in the handler is row 0x20 and
        ' not a row selected earlier.
        View.ListView1.SelectedItems.Clear()
        View.ListView1.Items(&H20).Selected = True
        ' The lowercase reply checks that the hex parse accepts a and A alike.
        Using New Answers("5a")
            Raise(View.ListView1, "OnDoubleClick", EventArgs.Empty)
        End Using
        Assert.AreEqual(&H5A, Device.ReadByte(&H20))
        Assert.AreEqual({" 20", "5A", "01011010"}, Cells(View, &H20))
        Device.WriteByte(&H21, &H11)
        Device.WriteByte(&H22, &H22)
        Assert.AreEqual({&H11, &H22}, {Device.ReadByte(&H21), Device.ReadByte(&H22)}, "one write after another")
    End Sub

    <Test>
    Public Sub ProgramFromFileWritesAndVerifies()
        Dim DataFile As String = Path.Combine(Path.GetTempPath, "WinROM program.txt")
        ' Each line holds an address, a tab and a data byte, all in hex.
        File.WriteAllText(DataFile, "00" & vbTab & "A5" & vbCrLf & "7F" & vbTab & "3C" & vbCrLf)
        FRM.TreeView1.SelectedNode = Node(2)
        ' The file path is typed into the file dialog's entry and Open is pressed. Yes then
        ' confirms the flash.
        Using Dialogs As New Answers(DataFile, "Yes")
            FRM.MenuItem2.PerformClick()
            ' Skip(1) drops the file dialog's own text, leaving the confirmation and the closing
            ' message.
            Assert.AreEqual({"Begin Flashing EEPROM with Contents of " & DataFile & "?", "Please power cycle the system to load new EEPROM contents."}, Dialogs.Said.Skip(1))
        End Using
        Dim Device As EEPROMObject = Node(2)
        Assert.AreEqual({&HA5, &H3C}, {Device.ReadByte(0), Device.ReadByte(&H7F)})
        ' The newest DataView already shows the new byte at row 0, so the program refreshes the
        ' view after writing.
        Assert.AreEqual("A5", Cells(LastView, 0)(1))
    End Sub

    <Test>
    Public Sub FillWithFFWritesEveryByte()
        FRM.TreeView1.SelectedNode = Node(2)
        Using New Answers("Yes")
            FRM.MenuItem4.PerformClick()
        End Using
        Dim Device As EEPROMObject = Node(2)
        ' EEPROMData is read again before the check, so every one of the 256 bytes comes from the
        ' device and not from an earlier copy.
        Device.ReadEntireEEPROM()
        Assert.True(Device.EEPROMData.All(Function(Value) Value = &HFF))
        Assert.AreEqual("FF", Cells(LastView, 255)(1))
    End Sub

    <Test>
    Public Sub AboutShowsItsLines()
        Using Dialogs As New Answers()
            FRM.MenuItem6.PerformClick()
            ' Single fails if About opened more than one dialog. Its controls' texts are joined in
            ' one entry, so both lines are looked for within it.
            StringAssert.Contains("WinROM: An EEPROM utility for CalteZa Controllers.", Dialogs.Said.Single)
            StringAssert.Contains("CalteZa XIO3130 PCI-Express Switch", Dialogs.Said.Single)
        End Using
    End Sub

    <Test>
    Public Sub F5Rescans()
        Dim Before As TreeNode = Node(1)
        Raise(FRM.TreeView1, "OnKeyDown", New KeyEventArgs(Keys.F5))
        ' F5 builds new nodes, so the node at bus 1 is a different object afterwards. The tree
        ' again holds 13 bus nodes.
        Assert.AreNotSame(Before, Node(1))
        Assert.AreEqual(13, FRM.TreeView1.Nodes(0).Nodes.Count)
        Assert.AreEqual("WinROM v1.22", FRM.Text)
    End Sub

    <Test>
    Public Sub F12BurnsEveryDeviceFromItsFile()
        Dim Folder As String = Path.Combine(Path.GetTempPath, "WinROM batch")
        Dim DataFiles As String = Path.Combine(Folder, "EEPROM Data Files")
        Dim WorkingFolder As String = Directory.GetCurrentDirectory
        Directory.CreateDirectory(DataFiles)
        File.WriteAllText(Path.Combine(DataFiles, "XIO2200.txt"), "10" & vbTab & "C3" & vbCrLf)
        File.WriteAllText(Path.Combine(DataFiles, "AC46104C.txt"), "10" & vbTab & "C3" & vbCrLf & "11" & vbTab & "1G" & vbCrLf)
        ' The data files are found relative to the current directory, so it is moved to Folder.
        ' The Finally block puts it back even if an assert fails.
        Directory.SetCurrentDirectory(Folder)
        Try
            Using Dialogs As New Answers("Yes")
                Raise(FRM.TreeView1, "OnKeyDown", New KeyEventArgs(Keys.F12))
                Assert.Contains("Programming data source file error in line 2." & vbCrLf & "            Programming aborted.", Dialogs.Said)
                ' The device ID 8020104C has no file of its own, so that device is skipped with
                ' this message.
                Assert.Contains(Folder & "\EEPROM Data Files\8020104C.txt was not found. Skipping this device.", Dialogs.Said)
                Assert.AreEqual("Please power cycle the system to load new EEPROM contents.", Dialogs.Said.Last)
            End Using
        Finally
            Directory.SetCurrentDirectory(WorkingFolder)
        End Try
        Assert.AreEqual(&HC3, CType(Node(4), EEPROMObject).ReadByte(&H10), "the 8231104C from XIO2200.txt")
        Assert.AreEqual(&H40, CType(Node(1), EEPROMObject).ReadByte(&H10), "a file with a bad line writes nothing")
    End Sub

    <Test>
    Public Sub ClosingThanksUnlessNoThanks()
        Using Dialogs As New Answers()
            Dim Window As New Form1
            Window.Show()
            Window.Close()
            Assert.AreEqual({"Thank you for choosing CalteZa."}, Dialogs.Said)
            ' In Engineering_Mode, closing shows no thanks message, so the count below stays at 1.
            ' The flag is cleared again at once.
            Engineering_Mode = True
            Window = New Form1
            Window.Show()
            Window.Close()
            Engineering_Mode = False
            Assert.AreEqual(1, Dialogs.Said.Count)
        End Using
    End Sub

End Class
