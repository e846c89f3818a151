Imports HIDEasy

''' <summary>
''' HIDEasy example: opens the HID device at the path given as first argument (default the
''' stand-in's "\\?\hid#stub"), prints its strings, attributes, capabilities and items,
''' prints the items that change as input reports arrive, switches the last output item and
''' the first feature item on, writes those reports, and closes. Input is read and reports
''' are written through the HID calls (HidD_GetInputReport, HidD_SetOutputReport,
''' HidD_SetFeature), because Mono's FileStream refuses a handle it did not open itself.
''' </summary>
Module HIDEasyExample
    Sub Main(ByVal args As String())
        Dim Path As String = If(args.Length > 0, args(0), "\\?\hid#stub")
        Using Device As New HIDDevice(Path, "example", HIDDevice.ReadMethodType.ByHIDPCall, _
            HIDDevice.WriteOutputMethodType.ByHIDPCall, HIDDevice.WriteFeatureMethodType.ByHIDPCall)
            Device.InitHIDItems()
            Console.WriteLine(Device.GetInformations())

            AddHandler Device.HIDDeviceItemChanged, Sub(sender As Object, e As HIDDeviceItemChangedEventArgs)
                                                        Console.WriteLine("Changed ({0}): {1} = {2}", e.ReportType, e.ItemChanged.FriendlyName, e.ItemChanged.LogicalValue)
                                                    End Sub
            AddHandler Device.HIDDeviceReportReceived, Sub(sender As Object, e As HIDDeviceReportReceivedEventArgs)
                                                           Console.WriteLine("Report: " & e.Report.ToString)
                                                       End Sub
            Device.WriteReportMethod = HIDDevice.WriteReportMethodType.ByCallWriteReport
            Device.Open()
            ' Input reports arrive on the read thread meanwhile.
            Threading.Thread.Sleep(1000)

            Dim OutputItem As HIDItem = Device.OutputItems(Device.OutputItems.Count - 1)
            OutputItem.LogicalValue = 1
            If Device.FeatureItems.Count > 0 Then Device.FeatureItems(0).LogicalValue = 1
            Device.WriteAllModifiedOutputAndFeatureReports()

            Device.Close()
            Console.WriteLine("Closed.")
        End Using
    End Sub
End Module
