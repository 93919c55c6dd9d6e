' Scans the PCI buses for devices whose configuration dword ends in 104C and builds a tree in
' TreeView1 with four levels: group, bus, device, and EEPROM object. From that tree the user can
' read a device's EEPROM, program it from a tab-separated hex file, fill it with 0xFF, or program
' every found device in one batch. Execute fills both TreeView1 and EEPROMArrayList. The menu
' handlers act on the selected node cast to EEPROMObject, while BatchBurn walks EEPROMArrayList.
' Every write goes through WriteEntireEEPROM with a list of address/data entries and is followed
' by PopulateLV to refresh the shown contents. Nodes that are not EEPROMObject instances make the
' casts fail, and the popup and mouse-down handlers catch that failure to hide or skip the menu.
Imports System.IO
Imports System.ComponentModel
Imports PciBusAccessLib

Public Class Form1

    Public Sub New()

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Holds each EEPROMObject that the last scan added to the tree, in scan order; BatchBurn
    ''' iterates it, and red unprogrammable nodes are never added to it.
    ''' </summary>
    Dim EEPROMArrayList As New ArrayList

    ''' <summary>
    ''' Scanning runs during Load, so if nothing is found, Execute ends the process before the form
    ''' is shown.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        DBWrite("Load main complete.")
        'open the debug window
        If DebugMode Then
            DebugFRM.Show()
        End If


        'traverse the tree and populate it
        Execute()

        ' The tooltip is attached only after Execute has filled the tree.
        Dim ToolTip1 As New ToolTip()
        ToolTip1.SetToolTip(Me.TreeView1, "Click a selected device to begin.")

    End Sub

    ''' <summary>
    ''' Walks every bus and device slot and adds a node chain for each match: one group node at the
    ''' root, then a new Bus node per matching device, so two devices on one bus give two Bus nodes.
    ''' Each handled device gets exactly one child, either an EEPROMObject or a red text node.
    ''' </summary>
    Sub Execute()

        'create variable PciAccess
        Dim PciAccess As New PcibusAccessLib.CPcibusAccess
        ' Receives the first configuration dword of each slot; under the PCI layout the vendor ID
        ' is its low 16 bits, which are the last four hex digits of its X8 form.
        Dim D32Read As UInt32


        ' G_PCINODE is local and is assigned only while the tree has no root nodes, so the tree
        ' must be empty when Execute starts, as the F5 handler ensures.
        Dim G_PCINODE As TreeNode
        Dim B_PCINODE As TreeNode
        Dim D_PCINODE As TreeNode

        'sets up variables to be used to scan the pci bus(es)
        Dim Bus, Dev As Byte

        ' Counts every matching device, including red unprogrammable ones, so the total reported
        ' below may exceed the number of programmable entries.
        Dim DevCounter As Integer
        DevCounter = 0

        'begin output to debug window
        DBWrite("Begin bus scan...")

        'begin enumeration of bus
        EEPROMArrayList.Clear()
        ' Bus runs from 0 to 254 and Dev from 0 to 31, and the function and offset arguments stay
        ' 0, so only function 0 of each slot is examined.
        With TreeView1.Nodes
            'search entire bus
            For Bus = 0 To 254
                For Dev = 0 To 31

                    ' For example, a dword of 8231104C formats as "8231104C", which ends with
                    ' "104C" and is accepted; an empty slot that returns another value is skipped.
                    PciAccess.ReadPciDword(Bus, Dev, 0, 0, D32Read)

                    'device vendor ID = 104c for calteza

                    If (D32Read.ToString("X8").EndsWith("104C")) Then

                        'if no device has been found yet, add the TI controller group
                        'enclosing the devices at the top of the treeview
                        If TreeView1.GetNodeCount(False) = 0 Then
                            G_PCINODE = New TreeNode
                            G_PCINODE.Text = "CalteZa Controllers"
                            G_PCINODE.ImageIndex = 0
                            G_PCINODE.SelectedImageIndex = 0
                            .Add(G_PCINODE)
                        End If

                        'create a new node
                        B_PCINODE = New TreeNode
                        'set this node's traits, if a bus number is used
                        B_PCINODE.Text = "Bus: " & Bus.ToString().PadLeft(2, "0")
                        B_PCINODE.SelectedImageIndex = 5
                        B_PCINODE.ImageIndex = 5
                        'add B_PCINODE to G_NODE
                        G_PCINODE.Nodes.Add(B_PCINODE)

                        ' create a new node for the device entry
                        D_PCINODE = New TreeNode
                        D_PCINODE.Text = "Device: " & Dev.ToString().PadLeft(2, "0")
                        D_PCINODE.SelectedImageIndex = 4
                        D_PCINODE.ImageIndex = 4
                        'add D_PCINODE to B_NODE
                        B_PCINODE.Nodes.Add(D_PCINODE)

                        'check to see if the device is found in the lookup table
                        'if not, output warning and assume it is a cardbus device, or 
                        'possibly a calteza 4410. this is important because the
                        'EEPROM mangement in CB devices are different from 4410 devices
                        Dim EEPROMInfo As EEPROMObject

                        ' The full eight-digit string is passed, so the type lookup can depend on
                        ' the device ID in the upper four digits, not just on the vendor.
                        Select Case GetEEPROMType(D32Read.ToString("X8"))

                            ' For an unknown ID, Get_Icon_Type decides the fallback: 1 gives a
                            ' generic CardBus object, 2 gives a generic IEEE1394 object, and any
                            ' other value gives a red, non-selectable text node.
                            Case EEPROMType.UNKNOWN
                                DBWrite("Unknown TI device found (" & D32Read.ToString("X8") & ")")
                                DBWrite("Location: Bus " & Bus & ", Device " & Dev & ".")

                                Dim DevFlag As Integer
                                DevFlag = Get_Icon_Type(Bus, Dev)

                                'nope, but it is a CardBus
                                If DevFlag = 1 Then
                                    DBWrite("Assuming generic CB based.")
                                    EEPROMInfo = New GenericCardBusEEPROM(Bus, Dev)
                                    D_PCINODE.Nodes.Add(EEPROMInfo)
                                    EEPROMArrayList.Add(EEPROMInfo)
                                    DevCounter += 1
                                    EEPROMInfo.ImageIndex = 7
                                    EEPROMInfo.SelectedImageIndex = 7

                                    'or, it could be an IEEE1394 device
                                ElseIf DevFlag = 2 Then
                                    DBWrite("Assuming generic IEEE1394 based.")
                                    EEPROMInfo = New Generic1394EEPROM(Bus, Dev)
                                    D_PCINODE.Nodes.Add(EEPROMInfo)
                                    EEPROMArrayList.Add(EEPROMInfo)
                                    DevCounter += 1
                                    EEPROMInfo.ImageIndex = 7
                                    EEPROMInfo.SelectedImageIndex = 7
                                Else
                                    '...it's not cardbus, ieee1394, or putt-putt... so x2:
                                    'first: output a "red light" warning
                                    Dim F_PCINODE As New TreeNode
                                    ' The red node shows the raw ID and is not added to
                                    ' EEPROMArrayList, so later casts to EEPROMObject fail on it
                                    ' and batch programming never touches it.
                                    F_PCINODE.Text = D32Read.ToString("X8")
                                    DBWrite("Device is not 1394/CardBus/PCIe.")
                                    DBWrite("Device cannot be programmed by WinROM.")
                                    D_PCINODE.Nodes.Add(F_PCINODE)
                                    DevCounter += 1
                                    F_PCINODE.ForeColor = Color.Red
                                    F_PCINODE.ImageIndex = 7
                                    F_PCINODE.SelectedImageIndex = 7
                                End If

                            Case EEPROMType.PCI_CARDBUS
                                DBWrite("TI CardBus device found (" & D32Read.ToString("X8") & ")")
                                DBWrite("Location: Bus " & Bus & ", Device " & Dev & ".")
                                EEPROMInfo = New GenericCardBusEEPROM(Bus, Dev)
                                D_PCINODE.Nodes.Add(EEPROMInfo)
                                EEPROMArrayList.Add(EEPROMInfo)
                                DevCounter += 1

                            Case EEPROMType.PCI_CARDBUS_GPIO
                                DBWrite("TI GPI/O CardBus device found (" & D32Read.ToString("X8") & ")")
                                DBWrite("Location: Bus " & Bus & ", Device " & Dev & ".")
                                EEPROMInfo = New GPIOCardBusEEPROM(Bus, Dev)
                                D_PCINODE.Nodes.Add(EEPROMInfo)
                                EEPROMArrayList.Add(EEPROMInfo)
                                DevCounter += 1

                            Case EEPROMType.PCI_1394
                                DBWrite("TI IEEE1394 device found (" & D32Read.ToString("X8") & ")")
                                DBWrite("Location: Bus " & Bus & ", Device " & Dev & ".")
                                EEPROMInfo = New Generic1394EEPROM(Bus, Dev)
                                D_PCINODE.Nodes.Add(EEPROMInfo)
                                EEPROMArrayList.Add(EEPROMInfo)
                                DevCounter += 1

                            Case EEPROMType.PCI4410
                                DBWrite("TI 4410 device found (" & D32Read.ToString("X8") & ")")
                                DBWrite("Location: Bus " & Bus & ", Device " & Dev & ".")
                                EEPROMInfo = New PCI4410EEPROM(Bus, Dev)
                                D_PCINODE.Nodes.Add(EEPROMInfo)
                                EEPROMArrayList.Add(EEPROMInfo)
                                DevCounter += 1
                        End Select
                    End If
                Next
            Next
        End With

        DBWrite("Bus scan complete.")
        DBWrite("WinROM found " & DevCounter & " TI device(s)")

        ' With zero matches there is nothing to select, so End terminates the whole process at
        ' once, before the indexing below could fail on an empty tree.
        If DevCounter = 0 Then
            MsgBox("No TI devices were found, this program will now exit.", MsgBoxStyle.Critical, "WinROM")
            End
        End If


        TreeView1.ExpandAll()
        ' Descends four levels to pick the first device's child node: group, first bus, its
        ' device, and that device's object.
        TreeView1.SelectedNode = TreeView1.Nodes(0).Nodes(0).Nodes(0).Nodes(0)
        TreeView1.Nodes(0).EnsureVisible()

    End Sub

    ''' <summary>
    ''' Reads the selected device's EEPROM and shows it through PopulateLV; the EEPROM flag decides
    ''' whether the node can be read.
    ''' </summary>
    Private Sub MenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem1.Click

        DBWrite("User clicked MenuItem1 : Begin EEPROM read...")

        'the tree node that is currently active is hereby known as the
        'EEPROMNode...
        Dim EEPROMNode As EEPROMObject = TreeView1.SelectedNode

        'is it good?
        If EEPROMNode.EEPROM Then

            Console.WriteLine("Good")
            'OK start the EEPROM read process.....
            EEPROMNode.PopulateLV()
        Else
            'bad, or it must be a computer :)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Programs the selected device from a file in which each line has a hex address, a tab and a
    ''' hex data byte. For example, "1A&lt;tab&gt;FF" gives ADDR 0x1A and DATA 0xFF.
    ''' </summary>
    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click

        Dim iCount As Integer
        Dim line As String
        Dim RowArray() As String
        Dim NewEEPROMEntry As STRUCT_EEPROMINFO
        Dim delimChar As Char = ControlChars.Tab
        Dim DataFromFile As New ArrayList

        DBWrite("User clicked MenuItem2: Program EEPROM from file.")

        Dim EEPROMNode As EEPROMObject = TreeView1.SelectedNode

        If EEPROMNode.EEPROM Then
            ' The default file name matches the DeviceID.txt name that BatchBurn looks for.
            OpenFileDialog1.FileName = EEPROMNode.DeviceID & ".txt"
            If OpenFileDialog1.ShowDialog = DialogResult.OK Then
                If MsgBox("Begin Flashing EEPROM with Contents of " & OpenFileDialog1.FileName & "?", MsgBoxStyle.YesNo, "WinROM") = MsgBoxResult.Yes Then

                    'open the file to be read
                    Dim myStream As New StreamReader(OpenFileDialog1.FileName)

                    ' All lines are parsed before WriteEntireEEPROM is called, so a bad line
                    ' aborts the run before anything is written to the chip.
                    Try
                        ' Read each line from the file, put in the arraylist.
                        For iCount = 0 To 255
                            line = myStream.ReadLine()

                            ' In Visual Basic, comparing a string to Nothing is also true for an
                            ' empty string, so a blank line ends reading just as end of file does;
                            ' at most 256 lines are read.
                            If line = Nothing Then Exit For

                            NewEEPROMEntry = Nothing
                            RowArray = line.Split(delimChar)

                            ' A line without a tab makes RowArray(1) out of range, and a value
                            ' above FF overflows Byte; either error jumps to the Catch.
                            NewEEPROMEntry.DATA = Byte.Parse(RowArray(1), Globalization.NumberStyles.HexNumber)
                            NewEEPROMEntry.ADDR = Byte.Parse(RowArray(0), Globalization.NumberStyles.HexNumber)
                            DataFromFile.Add(NewEEPROMEntry)
                        Next

                        EEPROMNode.WriteEntireEEPROM(DataFromFile)
                        MsgBox("Please power cycle the system to load new EEPROM contents.", MsgBoxStyle.Information, "WinROM")
                        EEPROMNode.PopulateLV()
                    Catch
                        MsgBox("Programming data source file error in line " & iCount + 1 & "." & vbCrLf & "            Programming aborted.", MsgBoxStyle.Critical, "Data Source File Error")
                    End Try

                    ' The reader is closed after the Try in both the success and the error paths,
                    ' because the Catch does not rethrow.
                    myStream.Close()
                End If
            End If
        Else
            MsgBox("Please select a valid device.", MsgBoxStyle.Exclamation, "WinROM")
        End If

    End Sub

    ''' <summary>
    ''' Builds 256 entries with addresses 0 through 255 and data 0xFF, then writes them as a whole
    ''' image, so every address from 0 to 255 is set to 0xFF.
    ''' </summary>
    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem4.Click

        DBWrite("User clicked MenuItem4: Fill with 0xFF.")

        Dim EEPROMNode As EEPROMObject = TreeView1.SelectedNode

        If EEPROMNode.EEPROM Then

            If MsgBox("OK to fill EEPROM (Bus: " & EEPROMNode.Bus & " Device: " & EEPROMNode.Dev & ")?", MsgBoxStyle.YesNo, "WinROM") = MsgBoxResult.Yes Then
                Dim EraseArrayList As New ArrayList
                Dim ErasePass As Integer

                For ErasePass = 0 To 255
                    Dim myEEPROMInfo As New STRUCT_EEPROMINFO
                    myEEPROMInfo.ADDR = ErasePass
                    myEEPROMInfo.DATA = &HFF
                    EraseArrayList.Add(myEEPROMInfo)
                Next

                EEPROMNode.WriteEntireEEPROM(EraseArrayList)
                EEPROMNode.PopulateLV()
            Else
                Exit Sub
            End If
        Else
            MsgBox("Please select a valid device.", MsgBoxStyle.Exclamation, "WinROM")
        End If

    End Sub

    ''' <summary>
    ''' Shows all context menu items for an EEPROM node and hides them all otherwise. The cast fails
    ''' for group, bus, device and red nodes, and a missing selection makes the EEPROM test fail;
    ''' the Catch hides the items in both cases.
    ''' </summary>
    Private Sub ContextMenu1_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenu1.Popup

        Dim PopupNode As EEPROMObject

        Try
            PopupNode = TreeView1.SelectedNode

            For Each PopupItem As MenuItem In TreeView1.ContextMenu.MenuItems
                If PopupNode.EEPROM Then
                    PopupItem.Visible = True
                Else
                    PopupItem.Visible = False
                End If
            Next
        Catch ex As Exception
            For Each PopupItem As MenuItem In TreeView1.ContextMenu.MenuItems
                PopupItem.Visible = False
            Next
        End Try

    End Sub

    ''' <summary>
    ''' The farewell message is skipped in engineering mode; closing is never cancelled here.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If (Not Engineering_Mode) Then
            DBWrite("WinROM is closing...")
            MsgBox("Thank you for choosing CalteZa.")
        End If
    End Sub

    ''' <summary>
    ''' Fills the About dialog's text box with fixed lines and shows it modally, owned by this form.
    ''' </summary>
    Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem6.Click

        DBWrite("User clicked MenuItem6: About.")
        Dim AboutBox As New About
        AboutBox.Text = "About WinROM"
        AboutBox.RichTextBox1.Lines = New String() {"WinROM: An EEPROM utility for CalteZa Controllers.", _
        "", _
        "Coded by Alex Morgan", _
        "Copyright 2004-2007", _
        "Version: 1.22", _
        " ", _
        "WinROM Supports the Following Devices: ", _
        "CalteZa PCI1131", _
        "CalteZa PCI1220", _
        "CalteZa PCI1221", _
        "CalteZa PCI1225", _
        "CalteZa PCI1250", _
        "CalteZa PCI1251", _
        "CalteZa PCI1251B", _
        "CalteZa PCI1210", _
        "CalteZa PCI1211", _
        "CalteZa PCI1450", _
        "CalteZa PCI1451", _
        "CalteZa PCI1451A", _
        "CalteZa PCI4410", _
        "CalteZa PCI4410A", _
        "CalteZa PCI4450", _
        "CalteZa PCI4550", _
        "CalteZa PCI4451", _
        "CalteZa PCI4510", _
        "CalteZa PCI4520", _
        "CalteZa PCI1410", _
        "CalteZa PCI1410A", _
        "CalteZa PCI1510", _
        "CalteZa PCI1620", _
        "CalteZa PCI1420", _
        "CalteZa PCI1520", _
        "CalteZa PCI7x10 Series", _
        "CalteZa PCIxx20 Series", _
        "CalteZa PCIxx21 Series", _
        "CalteZa TSBLV23", _
        "CalteZa TSBLV26", _
        "CalteZa TSB43AAxx Series", _
        "CalteZa TSB43ABxx Series", _
        "CalteZa TSB82AA2", _
        "CalteZa PCI-Express Bridges", _
        "CalteZa PCIx515", _
        "CalteZa PCIxx12", _
        "CalteZa CheetahExpress", _
        "CalteZa XIO3130 PCI-Express Switch"}

        AboutBox.ShowDialog(Me)

    End Sub

    ''' <summary>
    ''' On any mouse button, finds the node under the pointer and opens the context menu only for
    ''' EEPROM nodes. Clicking empty space or a non-EEPROM node makes the cast or property access
    ''' fail, and the empty Catch ignores it.
    ''' </summary>
    Private Sub TreeView1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeView1.MouseDown

        Try
            Dim SenderTreeView As System.Windows.Forms.TreeView = CType(sender, System.Windows.Forms.TreeView)

            Dim MouseDownLoc As System.Drawing.Point = New System.Drawing.Point(e.X, e.Y)
            Dim TVClickedNode As EEPROMObject = SenderTreeView.GetNodeAt(MouseDownLoc)

            ' The device ID label is updated before the checks, so it changes even for nodes that
            ' go on to be refused.
            MenuItem5.Text = "PCI Device ID: " & TVClickedNode.DeviceID

            ' Nodes with ID 8235104C are refused here and are also skipped by BatchBurn; their
            ' message directs programming to the parent device with ID 8231104C.
            If TVClickedNode.DeviceID = "8235104C" Then
                MsgBox("This function must be programmed via the parent device (8231104C).", MsgBoxStyle.Information)
                Exit Sub
            End If

            If TVClickedNode.EEPROM Then
                ' The node is selected before the menu opens, so the menu handlers act on the
                ' clicked node.
                TreeView1.SelectedNode = TVClickedNode
                Me.TreeView1.ContextMenu.Show(Me, MouseDownLoc)
            End If
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Programs every device in EEPROMArrayList from the file "EEPROM Data
    ''' Files\&lt;DeviceID&gt;.txt" under the current directory. A missing file or a parse error
    ''' skips that device and moves on to the next.
    ''' </summary>
    Sub BatchBurn()

        DBWrite("User has selected Batch Burn.")

        Dim delimChar As Char = ControlChars.Tab
        Dim EEPROMArrayItem As EEPROMObject
        Dim pciLib As New PcibusAccessLib.CPcibusAccess
        Dim pciRegD As UInt32
        Dim SearchID, EEPROMFilePath As String
        Dim RowArray() As String
        Dim line As String
        Dim iCount As Integer
        Dim NewEEPROMEntry As STRUCT_EEPROMINFO
        Dim DataFromFile As New ArrayList
        Dim begindir As String

        ' Data files are located relative to the working directory at the time of the call, not
        ' relative to the executable's location.
        begindir = Directory.GetCurrentDirectory
        Console.WriteLine(begindir)

        DBWrite("Current Directory: " & begindir)

        'erm. read through the arraylist containing the eeprom objects.....
        For Each EEPROMArrayItem In EEPROMArrayList

            ' For a device with ID 8231104C, the function 0 dword of device 0 on the next bus
            ' decides the variant: 8235104C marks it XIO2200, and any other value clears the flag.
            If EEPROMArrayItem.DeviceID = "8231104C" Then
                'cheetah/express method of gpio.
                'read the next child device and see if it is an XIO2200
                ' -if so, set EEPROMArrayItem.XIO2200 to true.

                pciLib.ReadPciDword(EEPROMArrayItem.Bus + 1, 0, 0, 0, pciRegD)
                SearchID = pciRegD.ToString("X8")
                If SearchID = "8235104C" Then
                    EEPROMArrayItem.XIO2200 = True
                    DBWrite("Device is XIO2200")
                Else
                    EEPROMArrayItem.XIO2200 = False
                    DBWrite("Device is XIO2000")
                End If
            End If

            'don't erase the 4410 efuse!!!!!
            If (EEPROMArrayItem.DeviceID <> "8235104C") Then

                'for every entry in the list shared EEPROM list, go find the correct file to
                'read the data from. then send that data to the chip.
                DataFromFile.Clear()
                EEPROMFilePath = begindir & "\EEPROM Data Files\" & EEPROMArrayItem.DeviceID & ".txt"

                ' When the XIO2200 flag is set, the shared XIO2200.txt file is used instead of the
                ' per-ID file.
                If EEPROMArrayItem.XIO2200 Then
                    EEPROMFilePath = begindir & "\EEPROM Data Files\XIO2200.txt"
                End If

                DBWrite("Looking for file " & EEPROMFilePath)

                If System.IO.File.Exists(EEPROMFilePath) Then

                    DBWrite("File found")
                    'begin reading the data from the source file
                    Try

                        ' Using closes the file before the write starts, even when parsing throws.
                        Using myStream As New StreamReader(EEPROMFilePath)
                            ' Read each line from the file, put in the arraylist.
                            For iCount = 0 To 255
                                line = myStream.ReadLine()

                                If line = Nothing Then Exit For

                                NewEEPROMEntry = Nothing
                                RowArray = line.Split(delimChar)

                                NewEEPROMEntry.DATA = Byte.Parse(RowArray(1), Globalization.NumberStyles.HexNumber)
                                NewEEPROMEntry.ADDR = Byte.Parse(RowArray(0), Globalization.NumberStyles.HexNumber)
                                DataFromFile.Add(NewEEPROMEntry)
                            Next
                        End Using

                        EEPROMArrayItem.WriteEntireEEPROM(DataFromFile)
                        EEPROMArrayItem.PopulateLV()
                        'end reading the data from a file, write to the eeprom
                    Catch
                        ' A failure here aborts only the current device; the loop continues with
                        ' the remaining entries.
                        MsgBox("Programming data source file error in line " & iCount + 1 & "." & vbCrLf & "            Programming aborted.", MsgBoxStyle.Exclamation, "Data Source File Error")
                    End Try
                Else
                    'the file wasn't found.
                    DBWrite("File not found.")
                    MsgBox(EEPROMFilePath & " was not found. Skipping this device.", MsgBoxStyle.Exclamation, "Missing Data File")
                End If
            End If
        Next
        ' The power-cycle prompt is shown once after the loop, whether or not any device was
        ' actually written.
        MsgBox("Please power cycle the system to load new EEPROM contents.", MsgBoxStyle.Information, "WinROM")
    End Sub

    ''' <summary>
    ''' F5 rescans the buses and F12 starts batch programming after confirmation; other keys are
    ''' only echoed to the console.
    ''' </summary>
    Private Sub TreeView1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TreeView1.KeyDown
        Console.WriteLine(e.KeyCode)
        Select Case e.KeyCode
            Case Keys.F5
                DBWrite("Begin bus rescan...")
                Dim CapText As String
                CapText = Me.Text
                ' The caption is saved so it can be restored after the scan, which runs on the UI
                ' thread.
                Me.Text = "Scanning..."
                ' The tree is cleared first because Execute creates the group node only when the
                ' tree has no root nodes; Execute itself clears EEPROMArrayList.
                Me.TreeView1.Nodes.Clear()
                Execute()
                DBWrite("Bus rescan complete.")
                Me.Text = CapText

            Case Keys.F12
                DBWrite("BatchBurn requested")
                ' Batch programming uses the device list from the most recent scan, so devices
                ' added since then are not included until F5 is pressed.
                If MsgBox("This function will program ALL TI devices currently installed. Do you want to continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    BatchBurn()
                End If
        End Select
    End Sub
End Class
