Imports System.IO
Imports Xunit
Imports TelveFenNET_DLL.Actionners.Midi
Imports WelsaNor

' SelectItemBase reads Console.In and writes Console.Out, so these tests swap both.
Public Class WelsaNorSelectItemBaseTests

    ''' <summary>
    ''' Swaps both console streams so Select reads the typed text as its input and writes into a
    ''' buffer. The Finally block restores the originals even if Select throws, and copies the
    ''' captured output into printed, which is ByRef because the return value carries the result.
    ''' </summary>
    Private Shared Function Run(ByVal sel As SelectItemBase, ByVal typed As String, ByRef printed As String) As SelectedItemBase
        Dim oldIn As TextReader = Console.In
        Dim oldOut As TextWriter = Console.Out
        Dim output As New StringWriter()
        Console.SetIn(New StringReader(typed))
        Console.SetOut(output)
        Try
            Return sel.Select()
        Finally
            Console.SetIn(oldIn)
            Console.SetOut(oldOut)
            printed = output.ToString()
        End Try
    End Function

    ''' <summary>
    ''' Builds three ports in the order A, B, C, so the 1-based numbers used in the tests map 1 to
    ''' A, 2 to B and 3 to C.
    ''' </summary>
    Private Shared Function Ports() As MidiPortInformationCollection
        Dim col As New MidiPortInformationCollection("Midi Ports In")
        col.Add(New MidiPortInformation("A"))
        col.Add(New MidiPortInformation("B"))
        col.Add(New MidiPortInformation("C"))
        Return col
    End Function

    <Fact>
    Public Sub EnterSelectsTheDefault()
        Dim sel As New SelectItemBase(Ports(), True, "No Midi Port In")
        ' A default of 2 is expected to resolve to "B", the second item, when only Enter is
        ' pressed.
        sel.DefaultIndex = 2
        Dim printed As String = Nothing
        Dim r As SelectedItemBase = Run(sel, vbLf, printed)
        Assert.Equal(SelectErrorType.None, r.Error)
        Assert.Equal("B", r.itemBase.Name)
        Assert.Contains("[Enter] to select [2]", printed)
    End Sub

    <Fact>
    Public Sub NumberOutOfRangeIsAskedAgain()
        Dim sel As New SelectItemBase(Ports())
        Dim printed As String = Nothing
        ' The first line is too large for a 32-bit integer and "4" is one past the three items.
        ' The test expects each bad line to print an error and ask again, until "3" picks "C".
        Dim r As SelectedItemBase = Run(sel, "99999999999" & vbLf & "4" & vbLf & "3" & vbLf, printed)
        Assert.Contains("Error!", printed)
        Assert.Equal(SelectErrorType.None, r.Error)
        Assert.Equal("C", r.itemBase.Name)
    End Sub

    <Fact>
    Public Sub RAsksTheCallerToRefresh()
        Dim sel As New SelectItemBase(Ports(), True)
        ' With ExternalRefresh on, "R" is expected to return ExternalRefreshRequested with no item
        ' rather than a port.
        sel.ExternalRefresh = True
        Dim printed As String = Nothing
        Dim r As SelectedItemBase = Run(sel, "R" & vbLf, printed)
        Assert.Equal(SelectErrorType.ExternalRefreshRequested, r.Error)
        Assert.Null(r.itemBase)
    End Sub

    <Fact>
    Public Sub QQuits()
        Dim sel As New SelectItemBase(Ports(), True)
        sel.DefaultIndex = 1
        Dim printed As String = Nothing
        ' A lowercase "q" is expected to cancel even though a default is set.
        Dim r As SelectedItemBase = Run(sel, "q" & vbLf, printed)
        Assert.Equal(SelectErrorType.Cancelled, r.Error)
        Assert.Null(r.itemBase)
        ' The end of the input, with no default, quits too.
        Assert.Equal(SelectErrorType.Cancelled, Run(New SelectItemBase(Ports()), "", printed).Error)
    End Sub
End Class

' The program looks for plug-ins in its own folder, so it is run from a folder holding the
' program and its libraries but no TelveFenNET_Plugin_*.dll.
Public Class WelsaNorStartTests

    <Fact>
    Public Sub StartWithoutPluginStops()
        ' The three files are copied from the folder of the assembly that defines SelectItemBase.
        Dim binDir As String = Path.GetDirectoryName(GetType(SelectItemBase).Assembly.Location)
        ' A GUID in "N" format keeps each run's folder unique.
        Dim runDir As String = Path.Combine(Path.GetTempPath(), "welsanor-noplugin-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(runDir)
        Try
            For Each f As String In New String() {"WelsaNor.exe", "TelveFenNET_DLL.dll", "TelveFenNET_Midi.dll"}
                File.Copy(Path.Combine(binDir, f), Path.Combine(runDir, f))
            Next
            Dim psi As New ProcessStartInfo("mono", "WelsaNor.exe")
            psi.WorkingDirectory = runDir
            psi.UseShellExecute = False
            psi.RedirectStandardInput = True
            psi.RedirectStandardOutput = True
            ' Points HOME at the temporary folder, so paths under it stay inside the folder that
            ' Finally deletes.
            psi.EnvironmentVariables("HOME") = runDir
            Using p As Process = Process.Start(psi)
                ' Closing stdin makes any prompt see end of input instead of waiting.
                p.StandardInput.Close()
                ' Output is read to the end before waiting, so a full pipe cannot block the child
                ' from exiting.
                Dim printed As String = p.StandardOutput.ReadToEnd()
                Assert.True(p.WaitForExit(60000))
                Assert.Contains("No plugin found!", printed)
                Assert.Contains("Exit!", printed)
                Assert.DoesNotContain("Search Devices...", printed)
            End Using
        Finally
            ' The recursive delete also removes the copied binaries.
            Directory.Delete(runDir, True)
        End Try
    End Sub
End Class
