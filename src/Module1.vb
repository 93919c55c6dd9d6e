''' <summary>
''' Provides start-up and shared helpers for a Windows Forms tool that identifies PCI devices and
''' reads or writes their serial EEPROMs. Main reads the command-line switches, calibrates the
''' busy-wait length from the performance counter, exits if another copy is running, and then runs
''' the main form. Device handling works from the eight-hex-digit ID string taken from config dword
''' 0. DevIDLookup turns that string into a display name, GetEEPROMType picks the EEPROM access
''' method, and Get_Icon_Type classifies the device by its class code. Tick and SmallTick are spin
''' waits that pace bit-banged transfers, and Tick depends on the newFreq value that Main sets.
''' DBWrite records timestamped messages in the debug form only when /DEBUG was given.
''' </summary>
Module Module1

    ''' <summary>
    ''' Pairs an EEPROM byte address with its data byte.
    ''' </summary>
    Public Structure STRUCT_EEPROMINFO
        Public ADDR As Byte
        Public DATA As Byte
    End Structure

    ''' <summary>
    ''' Both calls fill X through ByRef, and a return of zero means the call failed, which SmallTick
    ''' and Tick test for.
    ''' </summary>
    Declare Function QueryPerformanceCounter Lib "Kernel32" (ByRef X As Long) As Short
    Declare Function QueryPerformanceFrequency Lib "Kernel32" (ByRef X As Long) As Short

    ''' <summary>
    ''' Number of performance-counter counts that Tick spins for. It is set once in Main and is 0
    ''' until then, in which case Tick returns after a single counter read.
    ''' </summary>
    Public newFreq As Long
    ''' <summary>
    ''' Holds the counter frequency divided by 32000 once Main has run; SmallTick declares its own
    ''' Freq and does not use this one.
    ''' </summary>
    Public Freq As Long

    ''' <summary>
    ''' These forms are created when the module is first used, so DBWrite can append to DebugFRM
    ''' before any form is shown.
    ''' </summary>
    Public WaitFRM As New WaitForm
    Public DebugFRM As New DebugForm
    Public FRM As New Form1
    ''' <summary>
    ''' Both flags are set from command-line switches in Main, before the first log call.
    ''' </summary>
    Public DebugMode As Boolean = False
    Public Engineering_Mode As Boolean = False
    ''' <summary>
    ''' Computed in Main as the primary monitor's bottom-right corner moved 397 pixels left and 293
    ''' pixels up.
    ''' </summary>
    Public Debug_Window_Location As Point

    ''' <summary>
    ''' Classifies function 0 of the device by its PCI class code bytes (0x0B is the base class,
    ''' 0x0A the subclass). 0x0C/0x00 (IEEE 1394) gives 2, 0x06/0x07 (CardBus bridge) gives 1, and
    ''' 0x06/0x04 (PCI-to-PCI bridge) gives 6. Any other pair reaches End Function without a Return,
    ''' so the result is the Integer default 0.
    ''' </summary>
    Function Get_Icon_Type(ByVal BUS As Byte, ByVal DEV As Byte) As Integer

        Dim Basetmp, Subtmp As Byte
        Dim PCI As New PcibusAccessLib.CPcibusAccess

        PCI.ReadPciByte(BUS, DEV, 0, &HB, Basetmp) 'read classcode
        PCI.ReadPciByte(BUS, DEV, 0, &HA, Subtmp) 'read subclass
        DBWrite("Device base class: 0x" & Basetmp.ToString("X2").PadLeft(2, "0"c))
        DBWrite("Device sub class: 0x" & Subtmp.ToString("X2").PadLeft(2, "0"c))
        If Basetmp = &HC And Subtmp = &H0 Then
            Return 2
        ElseIf Basetmp = &H6 And Subtmp = &H7 Then
            Return 1 'bus
        ElseIf Basetmp = &H6 And Subtmp = &H4 Then
            Return 6 'bridge
        End If

    End Function
    Sub Main()

        Dim args() As String

        Dim ThisMonitorSize As System.Drawing.Size
        Dim ScreenHeight As Integer
        Dim ScreenWidth As Integer

        ThisMonitorSize = SystemInformation.PrimaryMonitorSize
        ScreenHeight = ThisMonitorSize.Height
        ScreenWidth = ThisMonitorSize.Width
        Debug_Window_Location = New Point(ScreenWidth - 397, ScreenHeight - 293)

        args = Environment.GetCommandLineArgs()

        ' Switch matching is exact apart from letter case. The first element is the program path,
        ' which never matches, and unknown switches are ignored.
        For Each arg As String In args
            If arg.ToUpper = "/DEBUG" Then
                DebugMode = True
            End If

            If arg.ToUpper = "/NOTHANKS" Then
                Engineering_Mode = True
            End If
        Next

        QueryPerformanceFrequency(Freq)

        DBWrite("QueryPerformanceCounter: Success")
        DBWrite("Tested CPU Frequency: " & Freq & " Hz")
        ' Freq becomes counts per 1/32000 s, and newFreq is a quarter of that, so Tick waits about
        ' 1/128000 s. Example: at 10,000,000 Hz, 312.5 is stored in the Long as 312 (banker's
        ' rounding), and 312/4 gives newFreq = 78 counts, about 7.8 µs.
        Freq /= 32000
        newFreq = Freq / 4

        ' Checked after the timing setup but before the main form runs. A second copy beeps and
        ' ends at once.
        If PrevInstance() Then
            Beep()
            End 'end if detected another instance running...
        End If
        DBWrite("Begin load main...")

        ' Runs the message loop on FRM, and Main returns only when that form closes.
        Application.Run(FRM)

    End Sub 'main()

    Public Function PrevInstance() As Boolean   'this function checks whether another instance of this program is running

        ' The returned array includes the current process, so an upper bound above 0 means at
        ' least two processes share this name. Otherwise the function ends with no Return and
        ' yields False.
        If UBound(System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName)) > 0 Then
            Return True
        End If

    End Function

    ''' <summary>
    ''' Matches the ID string exactly: the device ID followed by the vendor ID, in uppercase as
    ''' ToString("X8") produces it. Lowercase or shorter strings give "Unknown". The keys differ
    ''' from GetEEPROMType's: some IDs get a name here but UNKNOWN there, and some (such as
    ''' AC40104C) have an EEPROM type but show as "Unknown".
    ''' </summary>
    Public Function DevIDLookup(ByVal DevID As String) As String

        Select Case DevID
            Case "AC8D104C"
                Return "PCI xx20"
            Case "AC46104C"
                Return "PCI 4520"
            Case "AC8F104C"
                Return "UltraMedia"
            Case "8020104C"
                Return "TSB12LV26"
            Case "AC8E104C"
                Return "PCI xx20"
            Case "AC41104C"
                Return "PCI 4410"
            Case "AC48104C"
                Return "PCI 7610"
            Case "AC4A104C"
                Return "PCI 7x10 SC"
            Case "AC4B104C"
                Return "PCI 7x10 SD/MMC"
            Case "AC4C104C"
                Return "PCI 7x10 MS"
            Case "AC54104C"
                Return "PCI 1620"
            Case "AC55104C"
                Return "PCI 1520"
            Case "AC50104C"
                Return "PCI 1410"
            Case "AC51104C"
                Return "PCI 1420"
            Case "AC49104C"
                Return "PCI 7410"
            Case "AC47104C"
                Return "PCI 7510"
            Case "AC56104C"
                Return "PCI 1510"
            Case "AC44104C"
                Return "PCI 4510"
            Case "AC42104C"
                Return "PCI 4451"
            Case "AC35104C"
                Return "PCI 1225"
            Case "8019104C"
                Return "TSB12LV23"
            Case "8021104C"
                Return "TSB43AA22"
            Case "8022104C"
                Return "TSB12LV27"
            Case "8023104C"
                Return "TSB43AB22"
            Case "8026104C"
                Return "TSB43AB21"
            Case "8024104C"
                Return "TSB43AB23"
            Case "8025104C"
                Return "TSB82AA2"
            Case "8031104C"
                Return "PCI 7x21"
            Case "AC1C104C"
                Return "PCI 1225"
            Case "8231104C"
                Return "XIO2x00"
            Case "8235104C"
                Return "XIO2x00"
            Case "8033104C"
                Return "Flash Media Controller"
            Case "8032104C"
                Return "7x21 1394 Controller"
            Case "8034104C"
                Return "SD Host Controller"
            Case "8035104C"
                Return "Smart Card Controller"
            Case "8039104C"
                Return "PCI xx12"
            Case "8036104C"
                Return "PCI x515"
            Case "AC52104C"
                Return "PCI 1451B"
            Case "AC41104C"
                Return "PCI 4410"
            Case "8232104C"
                Return "XIO 3130"
            Case "823E104C"
                Return "Cheetah Express"
            Case Else
                Return "Unknown"
        End Select

    End Function

    ''' <summary>
    ''' Chooses the EEPROM access method for the same ID strings that DevIDLookup uses. Any ID not
    ''' listed returns EEPROMType.UNKNOWN.
    ''' </summary>
    Public Function GetEEPROMType(ByVal DevID As String) As Integer

        Dim DevEEPROM As Integer

        Select Case DevID
            Case "AC8D104C" 'DEVICE ID OF New 4520 PCI XX20
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "AC46104C" 'DEVICE ID OF 4520 PCI 4520
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "AC40104C" 'DEVICE ID OF 4450 PCI 4450/4451
                DevEEPROM = EEPROMType.PCI_CARDBUS_GPIO
            Case "AC1B104C" 'DEVICE ID OF 4450 PCI 4450/4451/6010
                DevEEPROM = EEPROMType.PCI_CARDBUS_GPIO
            Case "AC52104C" 'DEV ID of 1451B
                DevEEPROM = EEPROMType.PCI_CARDBUS_GPIO
            Case "8020104C" 'DEV ID of 26
                DevEEPROM = EEPROMType.PCI_1394
            Case "AC8E104C" 'DEVICE ID OF New 4520 PCI XX20
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "AC41104C" 'PCI 4410
                DevEEPROM = EEPROMType.PCI4410
            Case "AC48104C" 'PCI 7610
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "AC54104C" 'PCI 1620
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "AC55104C" 'PCI 1520
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "AC50104C" 'PCI 1410
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "AC51104C" 'PCI 1420
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "AC49104C" 'PCI 7410
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "AC47104C" 'PCI 7510
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "AC56104C" 'PCI 1510
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "AC44104C" '4510
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "AC42104C" '4451
                DevEEPROM = EEPROMType.PCI_CARDBUS_GPIO
            Case "AC35104C" '1225
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "AC19104C" 'redwoord (not tested yet)
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "8019104C" 'TSB12LV23 (not tested yet)
                DevEEPROM = EEPROMType.PCI_1394
            Case "8021104C" 'TSB43AA22 (not tested yet)
                DevEEPROM = EEPROMType.PCI_1394
            Case "8022104C" 'TSB12LV27 (not tested yet)
                DevEEPROM = EEPROMType.PCI_1394
            Case "8023104C" 'TSB43AB22 (not tested yet)
                DevEEPROM = EEPROMType.PCI_1394
            Case "8026104C" 'TSB43AB21 (not tested yet)
                DevEEPROM = EEPROMType.PCI_1394
            Case "8024104C" 'TSB43AB23 (not tested yet)
                DevEEPROM = EEPROMType.PCI_1394
            Case "8025104C" 'TSB82AA2 (not tested yet)
                DevEEPROM = EEPROMType.PCI_1394
            Case "8031104C" '7x21
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "AC1C104C" '1225
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "AC1A104C" '7510
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "8231104C" 'XIO2x00 (not tested yet)
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "8235104C" 'XIO2x15 (not tested yet)
                DevEEPROM = EEPROMType.PCI_1394
            Case "8036104C" 'PCI x515 (not tested yet)
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "8039104C" 'PCI xx12 (not tested yet)
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "8232104C" 'XIO 3130 (not tested yet)
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case "823E104C" 'Cheetah Express (not tested yet)
                DevEEPROM = EEPROMType.PCI_CARDBUS
            Case Else
                'Unknown Device. need to define its Device ID.
                DevEEPROM = EEPROMType.UNKNOWN
        End Select

        Return DevEEPROM

    End Function

    ''' <summary>
    ''' Busy-waits Duration milliseconds. Elapsed time is (StopTime - StartTime) / Freq * 1000,
    ''' computed as a Double and rounded into a Long. Example: Duration 20 at 10,000,000 Hz exits
    ''' once the difference reaches 195,000 counts, because 19.5 ms rounds to 20.
    ''' </summary>
    Function SmallTick(ByVal Duration As Long)

        Dim StartTime As Long
        Dim StopTime As Long
        Dim Freq As Long
        Dim CurrentRunTime As Long

        Do While True
            ' If the start reading fails, it logs and tries again, so the function returns only
            ' once the counter works.
            If QueryPerformanceCounter(StartTime) = 0 Then 'Counter is zero = not supported
                DBWrite("High-resolution counter not supported")
            Else
                Do While True
                    ' Fills the local Freq with raw counts per second, not the divided
                    ' module-level value.
                    QueryPerformanceFrequency(Freq) 'This value need to be checked oncein a while.
                    QueryPerformanceCounter(StopTime)
                    CurrentRunTime = (StopTime - StartTime) / Freq * 1000
                    If CurrentRunTime >= Duration Then
                        Exit Function
                    End If

                Loop
            End If
        Loop

    End Function

    ''' <summary>
    ''' Spins for newFreq counter counts after its start reading and is called after each line
    ''' change in the EEPROM transfers. On a failed counter read it retries without logging.
    ''' </summary>
    Sub Tick()

        Dim StartTime As Long
        Dim StopTime As Long
        Dim ScheduledFinish As Long

        Do While True
            If QueryPerformanceCounter(StartTime) = 0 Then 'Counter is zero = not supported
            Else
                ScheduledFinish = StartTime + newFreq
                Do While True
                    QueryPerformanceCounter(StopTime)
                    If StopTime >= ScheduledFinish Then Exit Sub
                Loop
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Appends "[time of day] message" to the debug form only when DebugMode is set, and otherwise
    ''' does nothing.
    ''' </summary>
    Sub DBWrite(ByRef Output As String)

        If DebugMode Then

            Dim ActiveFRM As Form
            Dim PresentTime As Date

            ' Captured before the text box takes focus, so focus can be handed back and the user's
            ' form stays active while logging.
            ActiveFRM = Form.ActiveForm
            PresentTime = Now

            DebugFRM.RichTextBox1.AppendText("[" & PresentTime.TimeOfDay.ToString & "] " & Output & vbCrLf)
            ' Focus plus ScrollToCaret keeps the newest line in view.
            DebugFRM.RichTextBox1.Focus()
            DebugFRM.RichTextBox1.ScrollToCaret()
            If ActiveFRM IsNot Nothing Then ActiveFRM.Focus()

        End If

    End Sub

End Module
