Imports System.IO
Imports System.Threading
Imports Xunit
Imports HIDEasy

''' <summary>
''' HIDEasy through the HID stand-in (libhid.so and HIDEasy.dll.config beside the tests): its
''' device has buttons 1-4 and X in the input report, the LEDs Play, Pause and Record in a
''' collection of their own in the output report. Each test gives the stand-in a folder of its
''' own for input.hex and output.hex. Reads and writes go through the HID calls, as Mono's
''' FileStream refuses the stand-in's handle.
''' </summary>
Public Class HIDEasyTests

    Private Shared Function NewDevice(ByVal Name As String, ByVal ReadInput As HIDDevice.ReadMethodType, ByRef Dir As String) As HIDDevice
        Dir = Path.Combine(Path.GetTempPath(), "hid-tests-" & Process.GetCurrentProcess().Id & "-" & Name)
        Directory.CreateDirectory(Dir)
        Environment.SetEnvironmentVariable("HID_STUB_DIR", Dir)
        Dim Device As New HIDDevice("\\?\hid#stub", Name, ReadInput, HIDDevice.WriteOutputMethodType.ByHIDPCall, HIDDevice.WriteFeatureMethodType.NoWrite)
        Device.InitHIDItems()
        Return Device
    End Function

    <Fact>
    Public Sub ItemsAreBuiltFromTheCapabilities()
        Dim Dir As String = Nothing
        Dim Node As HIDLinkCollectionNode
        Using Device = NewDevice("caps", HIDDevice.ReadMethodType.NoRead, Dir)
            Node = Device.LinkCollectionNode(1)
            Assert.Equal(1US, Node.Index)
            Dim Inputs = Device.InputItems.ToList()
            Assert.Equal({0, 1, 2, 3, 4}, Inputs.Select(Function(i) CInt(i.DataIndex)))
            Assert.Equal({"9:1", "9:2", "9:3", "9:4", "1:30"}, Inputs.Select(Function(i) i.UsagePage.ToString("X") & ":" & i.Usage.ToString("X")))
            Assert.Equal({True, True, True, True, False}, Inputs.Select(Function(i) i.IsButton))
            ' One range caps entry: chained from its first item.
            Assert.Same(Inputs(0), Inputs(3).FirstArrayItem)
            Assert.Same(Inputs(2), Inputs(1).NextArrayItem)
            Assert.Equal("Generic Desktop, Game Pad / Button 1", Inputs(0).FriendlyName)
            ' Buttons of the top collection form no radio group; the LEDs of collection 1 do.
            Assert.False(Inputs(0).IsRadioButton)
            Dim Outputs = Device.OutputItems.ToList()
            Assert.Equal(3, Outputs.Count)
            Assert.True(Outputs.All(Function(i) i.IsRadioButton AndAlso i.RadioButtonGroup = Outputs(0).RadioButtonGroup))
        End Using
        ' A node kept after its device is closed belongs to no collection any more.
        Assert.Equal(0US, Node.Index)
    End Sub

    <Fact>
    Public Sub InputReportSetsItemValuesAndRaisesTheirChanges()
        Dim Dir As String = Nothing
        Using Device = NewDevice("input", HIDDevice.ReadMethodType.ByHIDPCall, Dir)
            File.WriteAllText(Path.Combine(Dir, "input.hex"), "00 05 80" & vbLf)
            Dim Changed As New List(Of String)
            Dim Received As New AutoResetEvent(False)
            AddHandler Device.HIDDeviceItemChanged, Sub(s, e) Changed.Add(e.ItemChanged.FriendlyName & "=" & e.ItemChanged.LogicalValue)
            AddHandler Device.HIDDeviceReportReceived, Sub(s, e) Received.Set()
            Device.Open()
            Assert.True(Received.WaitOne(3000))
            Assert.Equal({1, 0, 1, 0, 128}, Device.InputItems.Select(Function(i) i.LogicalValue))

            Changed.Clear()
            File.AppendAllText(Path.Combine(Dir, "input.hex"), "00 04 80" & vbLf)
            Assert.True(Received.WaitOne(3000))
            Device.Close()
            Assert.Equal({"Generic Desktop, Game Pad / Button 1=0"}, Changed)
        End Using
    End Sub

    <Fact>
    Public Sub OutputReportIsBuiltFromTheItemValues()
        Dim Dir As String = Nothing
        Using Device = NewDevice("output", HIDDevice.ReadMethodType.NoRead, Dir)
            Device.WriteReportMethod = HIDDevice.WriteReportMethodType.ByCallWriteReport
            Device.Open()
            Dim Pause As HIDItem = Device.OutputItems(1)
            Pause.LogicalValue = 1
            Assert.True(Pause.HasChanged)
            Device.WriteAllModifiedOutputAndFeatureReports()
            Device.Close()
            Assert.False(Pause.HasChanged)
            Assert.Equal({"00 02"}, File.ReadAllLines(Path.Combine(Dir, "output.hex")))
        End Using
    End Sub

    <Fact>
    Public Sub ItemsAreReplacedAndRemovedByTheirCollection()
        Dim Dir As String = Nothing
        Using Device = NewDevice("items", HIDDevice.ReadMethodType.NoRead, Dir), Other = NewDevice("items2", HIDDevice.ReadMethodType.NoRead, Dir)
            Dim Outputs As HIDItemCollection = Device.OutputItems
            Dim Pause As HIDItem = Other.OutputItems(1)
            Outputs(0, 1) = Pause
            Assert.Same(Pause, Outputs(1))
            Assert.Throws(Of HIDException)(Sub() Outputs(5, 2) = Pause)

            ' A removed item belongs to no collection and can be added again.
            Dim Play As HIDItem = Outputs(0)
            Dim Changed As Integer = 0
            AddHandler Outputs.HIDItemChanged, Sub(s, e) Changed += 1
            CType(Outputs, IList).RemoveAt(0)
            Play.LogicalValue = 1
            Assert.Equal(0, Changed)
            CType(Outputs, IList).Add(Play)
            Assert.Same(Play, Outputs(0))
        End Using
    End Sub

    <Fact>
    Public Sub RadioButtonOnSwitchesTheOthersOfItsGroupOff()
        Dim Dir As String = Nothing
        Using Device = NewDevice("radio", HIDDevice.ReadMethodType.NoRead, Dir)
            Dim Play As HIDItem = Device.OutputItems(0)
            Dim Record As HIDItem = Device.OutputItems(2)
            Play.LogicalValue = 1
            Record.LogicalValue = 1
            Assert.Equal(0, Play.LogicalValue)
            Assert.Equal(1, Record.LogicalValue)
        End Using
    End Sub
End Class
