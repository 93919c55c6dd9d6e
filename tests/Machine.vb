Imports System.IO
Imports System.Reflection

<Assembly: Apartment(Threading.ApartmentState.STA)>

''' <summary>
''' Points the PCI stand-in at the tests' machine file and opens WinROM's main window on it, as
''' Main does, once for all tests.
''' </summary>
<SetUpFixture>
Public Class Machine

    <OneTimeSetUp>
    Public Sub OpenMainWindow()
        Environment.SetEnvironmentVariable("PCIBUS_MACHINE", Path.Combine(TestContext.CurrentContext.TestDirectory, "TestMachine.txt"))
        FRM.Show()
    End Sub

    ''' <summary>
    ''' The node under "Bus: NN" > "Device: 00" in the main window's tree (the bus in decimal).
    ''' </summary>
    Public Shared Function Node(ByVal Bus As Integer) As TreeNode
        Dim BusNode As TreeNode = FRM.TreeView1.Nodes(0).Nodes.Cast(Of TreeNode).FirstOrDefault(Function(N) N.Text = "Bus: " & Bus.ToString("00"))
        Return If(BusNode Is Nothing, Nothing, BusNode.Nodes(0).Nodes(0))
    End Function

    ''' <summary>
    ''' Raises a control's event through its protected On... method, as the user's action would.
    ''' </summary>
    Public Shared Sub Raise(ByVal Target As Object, ByVal Method As String, ByVal Args As EventArgs)
        Target.GetType.GetMethod(Method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Target, New Object() {Args})
    End Sub

    ''' <summary>
    ''' The list WriteEntireEEPROM takes, from address and data pairs.
    ''' </summary>
    Public Shared Function Entries(ByVal ParamArray AddressThenData() As Byte) As ArrayList
        Dim List As New ArrayList
        For i As Integer = 0 To AddressThenData.Length - 1 Step 2
            List.Add(New STRUCT_EEPROMINFO With {.ADDR = AddressThenData(i), .DATA = AddressThenData(i + 1)})
        Next
        Return List
    End Function

    ''' <summary>
    ''' The newest open DataView.
    ''' </summary>
    Public Shared Function LastView() As DataView
        Return Application.OpenForms.OfType(Of DataView).Last
    End Function

End Class
