Imports System.IO

''' <summary>
''' The sine server as the tine stand-in runs it: Form1 shown once, its module's requests served
''' through TEquipmentModule.Call as the server calls them, and one link across loopback.
''' </summary>
Public Class SineServerTests

    ''' <summary>
    ''' Declared before eqm on purpose: shared field initializers run in declaration order, so the
    ''' form is built and shown before the module lookup below runs.
    ''' </summary>
    Private Shared ReadOnly server As Form1 = StartServer()
    Private Shared ReadOnly eqm As TEquipmentModule = TKernel.Find("SINE", "SineServer")

    Private Shared Function StartServer() As Form1
        ' Points TINE_REGISTRY at a new random name under the temp folder before the form is
        ' built, so each run gets its own registry path.
        Environment.SetEnvironmentVariable("TINE_REGISTRY", Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
        Dim form As New Form1()
        form.Show()
        ' Pumps pending window messages so the form's show handling has finished before any test
        ' uses the server.
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' An empty data object. Read passes it as the input and Write passes it as the output, because
    ''' each call carries data in one direction only.
    ''' </summary>
    Private Shared ReadOnly noData As New TDataType(IntPtr.Zero)

    ''' <summary>
    ''' Calls the module directly, with no link. The output receives the value, the input is empty,
    ''' and the tine error code is returned as it is.
    ''' </summary>
    Private Shared Function Read(ByVal device As String, ByVal prp As String, ByVal output As TDataType) As Integer
        Return eqm.Call(device, prp, output, noData, Access.Read)
    End Function

    Private Shared Function Sine(ByVal device As String) As Single()
        ' 8192 floats on both sides, so CopyFrom fills the whole values array.
        Dim output As New TDataType(DataFormat.Float, 8192, "", 0)
        Dim values(8191) As Single
        Assert.Equal(tine.Error.NONE, Read(device, "Sine", output))
        Dim client As New TDataType(values)
        Assert.Equal(tine.Error.NONE, client.CopyFrom(output))
        Return values
    End Function

    ''' <summary>
    ''' Reads one 10-float array through SINEDEV_0, with one entry per device. The tests index entry
    ''' 4 to see SINEDEV_4's amplitude.
    ''' </summary>
    Private Shared Function Amplitudes() As Single()
        Dim values(9) As Single
        Dim client As New TDataType(values)
        Dim output As New TDataType(DataFormat.Float, 10, "", 0)
        Assert.Equal(tine.Error.NONE, Read("SINEDEV_0", "Amplitude", output))
        Assert.Equal(tine.Error.NONE, client.CopyFrom(output))
        Return values
    End Function

    Private Shared Function Info(ByVal device As String, ByVal count As Integer) As Form1.SineInfo()
        Dim values(count - 1) As Form1.SineInfo
        Dim client As New TDataType(values)
        ' Tagged structure format: the tag "SineInfo" and the marshalled struct size go with it. A
        ' count of 10 asks for the whole table, and 1 asks for the first entry only.
        Dim output As New TDataType(DataFormat.BClass, count, "SineInfo", Runtime.InteropServices.Marshal.SizeOf(GetType(Form1.SineInfo)))
        Assert.Equal(tine.Error.NONE, Read(device, "Info", output))
        Assert.Equal(tine.Error.NONE, client.CopyFrom(output))
        Return values
    End Function

    Private Shared Function Write(ByVal device As String, ByVal prp As String, ByVal input As TDataType, ByVal acc As Access) As Integer
        ' The caller picks the access, so a test can try a write with Access.Read and expect it to
        ' be refused.
        Return eqm.Call(device, prp, noData, input, acc)
    End Function

    <Fact>
    Public Sub StartSetsUpTenDevicesRefreshesTheSineAndSaysWhenItStops()
        Assert.True(server.Visible)
        Dim table As Form1.SineInfo() = Info("SINEDEV_0", 10)
        ' Only the first four entries are checked, because other tests change devices 4, 7 and 8.
        Assert.All(table.Take(4), Sub(d) Assert.Equal({256.0F, 1.0F, 5.0F, 0.0F}, {d.amplitude, d.frequency, d.noise, d.phase}))
        Dim before As Single() = Sine("SINEDEV_3")
        ' Waits past a background refresh. Random noise makes the new buffer differ from the old
        ' one.
        Threading.Thread.Sleep(1500)
        Assert.NotEqual(before, Sine("SINEDEV_3"))
        Dim out As New StringWriter()
        ' Captures the console so the stop message can be read back.
        Console.SetOut(out)
        eqm.Exit()
        ' Restores a writer on the real standard output with AutoFlush on, so later output still
        ' appears.
        Console.SetOut(New StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
        Assert.Equal("server stopping", out.ToString().Trim())
    End Sub

    <Fact>
    Public Sub SineIs8192ValuesOfAmplitude256PlusNoise()
        Dim values As Single() = Sine("SINEDEV_1")
        Assert.Equal(8192, values.Length)
        For i As Integer = 0 To 8191
            ' 6.2832/1024 is about one full turn per 1024 samples, so 8192 samples hold eight
            ' periods. For example, at i = 256 the clean value is about 256, so the sample must
            ' lie in 256..261.
            Dim clean As Double = Math.Sin(i * 6.2832 / 1024) * 256
            Assert.InRange(values(i) - clean, 0.0, 5.0)
        Next
    End Sub

    <Fact>
    Public Sub AmplitudeIsReadAndWrittenOnlyWithWriteAccess()
        Assert.Equal(256.0F, Amplitudes()(4))
        ' A write attempted with read access is refused with BAD_ACCESS and changes nothing.
        Assert.Equal(tine.Error.BAD_ACCESS, Write("SINEDEV_4", "Amplitude", New TDataType({100.0F}), Access.Read))
        Assert.Equal(tine.Error.NONE, Write("SINEDEV_4", "Amplitude", New TDataType({100.0F}), Access.Write))
        Assert.Equal(100.0F, Amplitudes()(4))
        Threading.Thread.Sleep(1500)
        ' After a refresh the peak is about 100 plus noise of 0..5. The lower bound of 99 allows
        ' for the rounded period constant.
        Assert.InRange(Sine("SINEDEV_4").Max(), 99.0F, 105.0F)
    End Sub

    <Fact>
    Public Sub InfoIsTheTaggedStructureInBClassFormatOnly()
        Dim device0 As Form1.SineInfo = Info("SINEDEV_0", 1)(0)
        ' The description is a fixed char array padded with NULs, so the trailing NULs are trimmed
        ' before comparing.
        Assert.Equal("Sine device  0 at your service", New String(device0.description).TrimEnd(ChrW(0)))

        ' The description is 64 NUL chars, so the structure marshals at its full size.
        Dim settings As New Form1.SineInfo With {.amplitude = 50, .frequency = 2, .noise = 1, .phase = 3, .description = New Char(63) {}}
        Assert.Equal(tine.Error.NONE, Write("SINEDEV_7", "Info", New TDataType({settings}), Access.Write))
        Dim device7 As Form1.SineInfo = Info("SINEDEV_7", 1)(0)
        Assert.Equal({50.0F, 2.0F, 1.0F, 3.0F}, {device7.amplitude, device7.frequency, device7.noise, device7.phase})

        ' Info is only served in BClass format; a Float request gets INV_DATA_FORMAT.
        Assert.Equal(tine.Error.INV_DATA_FORMAT, Read("SINEDEV_0", "Info", New TDataType(DataFormat.Float, 1, "", 0)))
    End Sub

    <Fact>
    Public Sub AFractionalOrNegativePhaseShiftsTheSineByWholeSamplesWithinItsBuffer()
        For Each phase As Single In {0.6F, -3.0F}
            Dim settings As New Form1.SineInfo With {.amplitude = 100, .frequency = 1, .noise = 0, .phase = phase, .description = New Char(63) {}}
            Assert.Equal(tine.Error.NONE, Write("SINEDEV_8", "Info", New TDataType({settings}), Access.Write))
            ' Regenerates device 8's buffer at once instead of waiting for the refresh. With noise
            ' 0 the values are exact.
            server.updateSine(8)
            Dim values As Single() = Sine("SINEDEV_8")
            ' CInt rounds to the nearest integer: 0.6 gives 1, and -3.0 gives -3.
            Dim shift As Integer = CInt(phase)
            ' Adding 8192 before Mod keeps the index in 0..8191, so a shift of -3 reads index
            ' 8189, where the zero crossing should be.
            Assert.Equal(0.0, values((shift + 8192) Mod 8192), 3)
            ' Ten samples past the crossing, the value is 100·sin(10·6.2832/1024), which is about
            ' 6.132, compared to 3 decimal places.
            Assert.Equal(100 * Math.Sin(10 * 6.2832 / 1024), values((shift + 10 + 8192) Mod 8192), 3)
        Next
    End Sub

    <Fact>
    Public Sub APropertyTheHandlerDoesNotServeIsNotDefined()
        ' A property the module doesn't serve is reported as PROP_NOT_DEFINED.
        Assert.Equal(tine.Error.PROP_NOT_DEFINED, Read("SINEDEV_0", "Frequency", New TDataType(DataFormat.Float, 1, "", 0)))
    End Sub

    <Fact>
    Public Sub ALinkReadsTheSineAcrossLoopback()
        ' Touching the shared field makes sure the server form exists before the link is attached.
        Assert.NotNull(server)
        Dim values(8191) As Single
        Dim replied As New Threading.ManualResetEvent(False)
        Dim link As New TLink()
        ' The callback runs on each reply but signals only once the buffer holds a positive value.
        Dim id As Integer = link.Attach("/SINE/SineServer/SINEDEV_2", "Sine", New TDataType(values), noData, 1, 1000, Sub(l) If values.Max() > 0 Then replied.Set(), 2, 0, IntPtr.Zero)
        Assert.True(id >= 0)
        ' The buffers hold zeros until the first background refresh, a second after the start.
        Assert.True(replied.WaitOne(10000))
        Assert.Equal(tine.Error.NONE, link.LinkStatus)
        ' The range covers the amplitude of 256 plus noise of up to 5, with a little tolerance.
        Assert.InRange(values.Max(), 250.0F, 262.0F)
        ' An unknown server name is rejected at attach time with a negative id.
        Assert.True(New TLink().Attach("/SINE/NoSuchServer/SINEDEV_2", "Sine", New TDataType(values), noData, 1, 1000, Nothing, 2, 0, IntPtr.Zero) < 0)
    End Sub

End Class
