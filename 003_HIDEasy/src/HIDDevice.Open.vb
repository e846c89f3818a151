Imports System.Threading
Imports System.Runtime.InteropServices

Partial Public Class HIDDevice

    ''' <summary>
    ''' Link collection nodes, read by InitHIDItems and released by Dispose.
    ''' </summary>
    Private _LinkCollectionNode As HIDLinkCollectionNodeCollection

#Region "Open"
    ''' <summary>
    ''' Opens the device with the requested methods (ReadInputMethod, WriteOutputMethod,
    ''' WriteFeatureMethod, ShareMethod), keeps the handle and its preparsed data in
    ''' _HandleAndRWS until Close or Dispose, opens the stream when a method uses it, starts
    ''' the read thread unless input is NoRead, and with WriteReportMethod Auto starts the
    ''' write timer. InitHIDItems must have run, because reports are parsed through the items.
    ''' Auto picks: input through the stream, output through the stream, feature through
    ''' HidD_SetFeature; a report type the device lacks gets NoRead or NoWrite.
    ''' </summary>
    Public Sub Open()
        If _IsOpen Then
            Throw New HIDException("Unable to open, HIDDevice is already open.")
        End If
        If _IsInit = False Then
            Throw New HIDException("Unable to open, HIDDevice is not initialized (call InitHIDItems first).")
        End If
        Dim RWS As RWSMethod = _ExpectedRWS
        With RWS
            If .ReadInputMethod = ReadMethodType.Auto Then
                .ReadInputMethod = If(_Capabilities.InputReportByteLength > 0, ReadMethodType.ByStreamCall, ReadMethodType.NoRead)
            End If
            If .WriteOutputMethod = WriteOutputMethodType.Auto Then
                .WriteOutputMethod = If(_Capabilities.OutputReportByteLength > 0, WriteOutputMethodType.ByStreamCall, WriteOutputMethodType.NoWrite)
            End If
            If .WriteFeatureMethod = WriteFeatureMethodType.Auto Then
                .WriteFeatureMethod = If(_Capabilities.FeatureReportByteLength > 0, WriteFeatureMethodType.ByHIDPCall, WriteFeatureMethodType.NoWrite)
            End If
        End With

        Dim HaRWS As HandleAndRWSMethod = OpenFile(_Path, RWS)
        If HaRWS.Handle.IsInvalid Then
            Throw New HIDException("Unable to open HID Device with path '" & _Path & "'.", Marshal.GetExceptionForHR(Marshal.GetHRForLastWin32Error()))
        End If
        Try
            HaRWS = GetPreparsedData(HaRWS)
            ' The read thread, HIDReport and WriteReport reach the handle and the preparsed
            ' data through _HandleAndRWS.
            _HandleAndRWS = HaRWS
            If RWS.ReadInputMethod = ReadMethodType.ByStreamCall Or _
                RWS.WriteOutputMethod = WriteOutputMethodType.ByStreamCall Or _
                RWS.WriteFeatureMethod = WriteFeatureMethodType.ByStreamCall Then
                _Stream = CreateStream(_HandleAndRWS, _Capabilities)
            End If
            _IsOpen = True
            If RWS.ReadInputMethod <> ReadMethodType.NoRead Then
                SyncLock (_LockReadThread)
                    _ReadDataThread = New ReadDataThread(Me, RWS.ReadInputMethod, _Stream, New ReadCallback(AddressOf OnReadedData), New ReadErrorCallback(AddressOf OnReadError))
                    _ReadThread = New Thread(AddressOf _ReadDataThread.ThreadProc)
                    _ReadThread.IsBackground = True
                    _ReadThread.Name = "HIDDevice read (" & _Path & ")"
                    _ReadThread.Start()
                End SyncLock
            End If
            If _WriteReportMethod = WriteReportMethodType.Auto And _
                (RWS.WriteOutputMethod <> WriteOutputMethodType.NoWrite Or RWS.WriteFeatureMethod <> WriteFeatureMethodType.NoWrite) Then
                SyncLock _WriteTimerLockObject
                    _WriteTimer = New Timer(AddressOf OnWriteReports, Nothing, _WriteTimerDelay, _WriteTimerDelay)
                End SyncLock
            End If
        Catch ex As Exception
            _IsOpen = False
            If _Stream IsNot Nothing Then
                _Stream.Dispose()
                _Stream = Nothing
            End If
            HaRWS = FreePreparsedData(HaRWS)
            _HandleAndRWS = CloseHIDHandle(HaRWS)
            Throw New HIDException("Unable to open HID Device with path '" & _Path & "'.", ex)
        End Try
    End Sub
#End Region

End Class
