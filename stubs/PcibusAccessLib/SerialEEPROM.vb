' Part of the PcibusAccessLib stand-in: the 256-byte serial EEPROM that a controller reaches by
' driving a data line and a clock line and sampling the data line back.
''' <summary>
''' Each line is low while the controller drives it low or the EEPROM pulls it low, else high.
''' Data falling while the clock is high is a START, data rising is a STOP. Bits are taken on each
''' rising clock, most significant first, and every ninth clock is the acknowledge. After a START
''' the control byte A0 makes the next byte the word address and each byte after it is stored there,
''' the address counting up; A1 sends the byte at the address, changing the data output only while
''' the clock is low, and the next one for as long as the controller acknowledges.
''' </summary>
Friend Class SerialEEPROM

    Private ReadOnly Memory() As Byte
    ''' <summary>
    ''' The lines as the controller drives them; both start high.
    ''' </summary>
    Public HostData As Boolean = True
    Public HostClock As Boolean = True
    ''' <summary>
    ''' False while the EEPROM pulls the data line low.
    ''' </summary>
    Private Output As Boolean = True
    ''' <summary>
    ''' idle, control, address, data (bytes to store) or sending.
    ''' </summary>
    Private Phase As String = "idle"
    ''' <summary>
    ''' Rising clocks in the current nine-clock frame.
    ''' </summary>
    Private Clocks As Integer
    Private Shifted As Integer
    Private Acking As Boolean
    Private Pointer As Byte

    Public Sub New(ByVal Contents() As Byte)
        Memory = Contents
    End Sub

    Public ReadOnly Property Data() As Boolean
        Get
            Return HostData AndAlso Output
        End Get
    End Property

    ''' <summary>
    ''' Where one write changes both lines, a falling clock takes effect before the data change and
    ''' a rising clock after it.
    ''' </summary>
    Public Sub Drive(ByVal NewData As Boolean, ByVal NewClock As Boolean)
        If HostClock AndAlso Not NewClock Then SetClock(False)
        Dim Before As Boolean = Data
        HostData = NewData
        If HostClock AndAlso Data <> Before Then
            Phase = If(Data, "idle", "control")
            Clocks = 0
            Output = True
        End If
        If NewClock AndAlso Not HostClock Then SetClock(True)
    End Sub

    Private Sub SetClock(ByVal High As Boolean)
        HostClock = High
        If Phase = "idle" Then Exit Sub
        If High Then
            Clocks += 1
            If Clocks <= 8 AndAlso Phase <> "sending" Then
                Shifted = ((Shifted << 1) Or If(Data, 1, 0)) And &HFF
                If Clocks = 8 Then Acking = Take(CByte(Shifted))
            ElseIf Clocks = 9 AndAlso Phase = "sending" AndAlso Not Acking AndAlso Data Then
                ' No acknowledge after a byte sent: the reading ends.
                Phase = "idle"
            End If
        ElseIf Clocks = 8 Then
            ' The acknowledge clock: pulled low after a byte received, let go after one sent.
            Output = Not Acking
        ElseIf Clocks = 9 Then
            Clocks = 0
            Acking = False
            Output = True
            If Phase = "sending" Then
                Shifted = Memory(Pointer)
                Pointer = CByte((Pointer + 1) And &HFF)
                Output = (Shifted And &H80) <> 0
            End If
        ElseIf Phase = "sending" Then
            Output = ((Shifted << Clocks) And &H80) <> 0
        End If
    End Sub

    ''' <summary>
    ''' A whole byte received; True when the EEPROM acknowledges it.
    ''' </summary>
    Private Function Take(ByVal Value As Byte) As Boolean
        Select Case Phase
            Case "control"
                If Value = &HA0 Then
                    Phase = "address"
                ElseIf Value = &HA1 Then
                    Phase = "sending"
                Else
                    Phase = "idle"
                    Return False
                End If
            Case "address"
                Pointer = Value
                Phase = "data"
            Case "data"
                Memory(Pointer) = Value
                Pointer = CByte((Pointer + 1) And &HFF)
        End Select
        Return True
    End Function

End Class
