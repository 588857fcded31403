''' <summary>
''' Drives fmMain through its controls, found by name, against the camera stand-in in stubs/. The
''' driver's getters are declared here only to see what the open camera was sent.
''' </summary>
Public Class fmMainTests

    ''' <summary>
    ''' Each of these driver getters reads back what the camera that is currently open in this
    ''' process was last sent, and ls_currentdeviceindex returns -1 once no camera is open, which
    ''' the open-button and window-closing tests check.
    ''' </summary>
    Private Declare Function ls_currentdeviceindex Lib "usblc32.dll" () As Int32
    Private Declare Function ls_getmode Lib "usblc32.dll" (ByRef ucMode As Byte, ucTimeOut As Byte) As UInt32
    Private Declare Function ls_getadcconfig Lib "usblc32.dll" (ByRef wConfig As UInt16) As UInt32
    Private Declare Function ls_getadcpga1 Lib "usblc32.dll" (ByRef wPGA As UInt16) As UInt32
    Private Declare Function ls_getadcoffset1 Lib "usblc32.dll" (ByRef wOffset As UInt16) As UInt32

    ''' <summary>
    ''' Searches the whole control tree, nested containers included, and returns the first match, so
    ''' a wrong name fails with an index error and a wrong type fails with a cast error.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Every test reads the form's outcome from the text of the slb1 status item, which carries
    ''' both driver errors and success messages.
    ''' </summary>
    Private Shared Function Status(form As Form) As String
        Return Find(Of StatusStrip)(form, "StatusStrip1").Items("slb1").Text
    End Function

    ''' <summary>
    ''' Returns the first curve's editable point list, so tests can Clear it and treat the count
    ''' climbing back to 2048 as a newly plotted frame.
    ''' </summary>
    Private Shared Function Points(form As Form) As ZedGraph.IPointListEdit
        Return Find(Of ZedGraph.ZedGraphControl)(form, "zg1").GraphPane.CurveList(0).Points
    End Function

    ''' <summary>
    ''' PerformClick runs the button's Click handler synchronously on this thread, so its effects
    ''' are visible as soon as the call returns.
    ''' </summary>
    Private Shared Sub Click(form As Form, name As String)
        Find(Of Button)(form, name).PerformClick()
    End Sub

    ''' <summary>Pumps the form's messages until the condition holds or ten seconds pass.</summary>
    Private Shared Function PumpUntil(condition As Func(Of Boolean), Optional seconds As Double = 10) As Boolean
        ' Returns False on timeout instead of throwing, so callers either assert on it or, as in
        ' the one-shot test, expect it to fail.
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Do Until condition()
            If watch.Elapsed.TotalSeconds > seconds Then Return False
            ' DoEvents lets the form's timers and handlers run on the test thread, and the short
            ' sleep keeps the loop from spinning flat out.
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Shows the form as the program does, waits for the driver to initialize, runs the test and
    ''' closes the form, which closes the camera. With enumerate, EnumDevices first opens a camera.
    ''' </summary>
    Private Shared Sub WithForm(enumerate As Boolean, test As Action(Of fmMain))
        ' Each test gets a fresh form, so settings and the open camera never carry over from one
        ' test to the next.
        Dim form As New fmMain()
        Try
            form.Show()
            Assert.True(PumpUntil(Function() Status(form) = "APPLICATION INITIALIZED"))
            If enumerate Then
                Click(form, "btn_enum")
                Assert.Equal("Close Device", Find(Of Button)(form, "btn_open").Text)
            End If
            test(form)
        Finally
            ' The Finally block closes the form even when an assertion fails; the IsDisposed check
            ' covers tests that close the form themselves, because closing a shown form disposes
            ' it.
            If Not form.IsDisposed Then form.Close()
        End Try
    End Sub

    ''' <summary>Sets the mode, starts and waits for a frame of 2048 points; returns its peak.</summary>
    Private Shared Function AcquireFrame(form As Form, mode As Integer) As Double
        Find(Of ComboBox)(form, "cb_mode").SelectedIndex = mode
        ' The seeded curve holds 2049 points, so after this Clear a count of exactly 2048 can only
        ' come from a new frame.
        Points(form).Clear()
        Click(form, "btn_start")
        Assert.True(PumpUntil(Function() Points(form).Count = 2048))
        ' The peak is the highest Y in the frame, which the exposure test compares between two
        ' exposure times.
        Return Enumerable.Range(0, 2048).Max(Function(i) Points(form)(i).Y)
    End Function

    <Fact>
    Public Sub Start_InitializesTheDriverAndSeedsAZeroCurve()
        WithForm(False,
            Sub(form)
                Assert.Equal(1, Find(Of ZedGraph.ZedGraphControl)(form, "zg1").GraphPane.CurveList.Count)
                ' Start-up seeds one curve of 2049 zero points, one more than a frame holds, which
                ' AcquireFrame relies on.
                Assert.Equal(2049, Points(form).Count)
                Assert.All(Enumerable.Range(0, 2049), Sub(i) Assert.Equal(0.0, Points(form)(i).Y))
            End Sub)
    End Sub

    <Fact>
    Public Sub EnumDevices_ListsTheCamerasAndOpensTheFirst_AlsoWhenOneIsOpen()
        WithForm(True,
            Sub(form)
                ' A second enumeration while camera 0 is already open must relist both cameras and
                ' reopen the first one rather than fail.
                Click(form, "btn_enum")
                Dim devices = Find(Of ComboBox)(form, "cb_devices")
                Assert.Equal({"Line Camera 1 SN0000", "Line Camera 2 SN0001"}, devices.Items.Cast(Of String)())
                Assert.Equal(0, devices.SelectedIndex)
                Assert.Equal("DEVICE >>Line Camera 1 SN0000<< OPENNED", Status(form))
                Assert.Equal("Close Device", Find(Of Button)(form, "btn_open").Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub EnumDevices_WithNoCameras_SaysNoneAttached()
        ' The test relies on USBLC_DEVICES set to 0 to make enumeration find no camera, and the
        ' Finally block clears it so later tests see cameras again.
        Environment.SetEnvironmentVariable("USBLC_DEVICES", "0")
        Try
            WithForm(False,
                Sub(form)
                    Click(form, "btn_enum")
                    Assert.Equal("NO DEVICES ATTACHED", Status(form))
                    Assert.Empty(Find(Of ComboBox)(form, "cb_devices").Items)
                End Sub)
        Finally
            Environment.SetEnvironmentVariable("USBLC_DEVICES", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ChoosingACamera_OpensIt()
        WithForm(True,
            Sub(form)
                ' Changing the selection alone opens the camera; this status shows only the
                ' serial, while enumeration shows the full name.
                Find(Of ComboBox)(form, "cb_devices").SelectedIndex = 1
                Assert.Equal("DEVICE >>SN0001<< OPENNED", Status(form))
                Assert.Equal(1, ls_currentdeviceindex())
            End Sub)
    End Sub

    <Fact>
    Public Sub OpenButton_ClosesAndOpensTheSelectedCamera()
        WithForm(True,
            Sub(form)
                ' The first click closes the open camera, so the driver index drops to -1; the
                ' second reopens the still-selected camera 0.
                Click(form, "btn_open")
                Assert.Equal("Open Device", Find(Of Button)(form, "btn_open").Text)
                Assert.Equal(-1, ls_currentdeviceindex())
                Click(form, "btn_open")
                Assert.Equal("Close Device", Find(Of Button)(form, "btn_open").Text)
                Assert.Equal("DEVICE >>SN0000<< OPENNED", Status(form))
            End Sub)
    End Sub

    <Fact>
    Public Sub OpenButton_WithNothingSelected_ShowsTheDriversError()
        WithForm(False,
            Sub(form)
                ' With no enumeration, nothing is selected, so the driver's error text reaches the
                ' status bar and the button keeps its Open caption.
                Click(form, "btn_open")
                Assert.Equal("NO DEVICE AT THIS INDEX", Status(form))
                Assert.Equal("Open Device", Find(Of Button)(form, "btn_open").Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub FreeRunning_PlotsFramesUntilStopped()
        WithForm(True,
            Sub(form)
                ' 20 frames a second, few enough that the frames plotted never keep DoEvents busy
                Find(Of TextBox)(form, "txb_exptime").Text = "50000"
                Click(form, "btn_exptime")
                ' Mode 2 keeps acquiring after the first frame, so the button stays on Stop.
                Assert.True(AcquireFrame(form, 2) > 0)
                Assert.Equal("Stop", Find(Of Button)(form, "btn_start").Text)
                ' Clearing and waiting again without another click proves a further frame arrives
                ' on its own.
                Points(form).Clear()
                Assert.True(PumpUntil(Function() Points(form).Count = 2048))
                Click(form, "btn_start")
                Assert.Equal("Start", Find(Of Button)(form, "btn_start").Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub Mode_IsSentAndOneShotPlotsOneFrame()
        WithForm(True,
            Sub(form)
                Dim mode As Byte
                ' Selecting a mode sends it at once, and ls_getmode reads it back from the open
                ' camera.
                Find(Of ComboBox)(form, "cb_mode").SelectedIndex = 1
                Assert.Equal(0UI, ls_getmode(mode, 10))
                Assert.Equal(1, mode)
                ' In mode 0 one frame is taken, the button returns to Start, and after a clear no
                ' point arrives within half a second, so PumpUntil must return False.
                AcquireFrame(form, 0)
                Assert.Equal("Start", Find(Of Button)(form, "btn_start").Text)
                Points(form).Clear()
                Assert.False(PumpUntil(Function() Points(form).Count > 0, 0.5))
            End Sub)
    End Sub

    <Fact>
    Public Sub ExposureTime_IsSentAndRefusedWhenZeroEmptyOrNegative()
        WithForm(True,
            Sub(form)
                ' ToArray forces the lazy Select to run here, in order, so both exposures are sent
                ' and measured before the peaks are compared.
                Dim peaks = {2000, 20000}.Select(
                    Function(us)
                        Find(Of TextBox)(form, "txb_exptime").Text = us.ToString()
                        Click(form, "btn_exptime")
                        Assert.Equal("OK", Status(form))
                        Return AcquireFrame(form, 0)
                    End Function).ToArray()
                ' A tenfold longer exposure must raise the peak by more than 1000 counts.
                Assert.True(peaks(1) > peaks(0) + 1000)
                ' Zero is parsed but rejected as out of range, while an empty or negative entry is
                ' rejected as invalid before any range check.
                Find(Of TextBox)(form, "txb_exptime").Text = "0"
                Click(form, "btn_exptime")
                Assert.Equal("VALUE OUT OF RANGE", Status(form))
                For Each entry In {"", "-5"}
                    Find(Of TextBox)(form, "txb_exptime").Text = entry
                    Click(form, "btn_exptime")
                    Assert.Equal("INVALID EXPOSURE TIME", Status(form))
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub Gain_SendsThePgaAndShowsVoltsPerVolt()
        WithForm(True,
            Sub(form)
                Dim pga As UInt16
                ' A PGA of 63 must show as 6.0 V/V, formatted with the current culture just as the
                ' form formats it.
                Find(Of TrackBar)(form, "tb_gain").Value = 63
                Assert.Equal(0UI, ls_getadcpga1(pga))
                Assert.Equal(63, pga)
                Assert.Equal(6.0F.ToString("0.0000 V/V"), Find(Of Label)(form, "lb_gain").Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub Offset_SendsSignMagnitudeAndShowsMillivolts()
        WithForm(True,
            Sub(form)
                Dim register As UInt16
                For Each steps In {-100, 100}
                    Find(Of TrackBar)(form, "tb_offset").Value = steps
                    Assert.Equal(0UI, ls_getadcoffset1(register))
                    ' Sign-magnitude means bit 8 holds the sign and the low bits the size, so -100
                    ' gives &H100 + &H64 = &H164 and 100 gives &H64.
                    Assert.Equal(If(steps < 0, &H164, &H64), register)
                    ' Each step is 1.2 mV, so the label should read -120.0 mV and then 120.0 mV.
                    Assert.Equal((steps * 1.2F).ToString("0.0 mV"), Find(Of Label)(form, "lb_offset").Text)
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub FullScale_SetsBit7OfTheAdcConfig()
        WithForm(True,
            Sub(form)
                Dim config As UInt16
                For Each index In {1, 0}
                    Find(Of ComboBox)(form, "cb_fullscale").SelectedIndex = index
                    Assert.Equal(0UI, ls_getadcconfig(config))
                    ' Index 1 must give 1 << 7 = 128, and going back to 0 must clear that bit
                    ' again.
                    Assert.Equal(index << 7, config)
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub Opening_ShowsEachCamerasOwnSettings()
        WithForm(True,
            Sub(form)
                Dim devices = Find(Of ComboBox)(form, "cb_devices")
                ' Each camera gets its own values, offset by its index, and camera 0 is set last,
                ' so the controls hold camera 0's values when the check loop starts.
                For Each camera In {1, 0}
                    devices.SelectedIndex = camera
                    Find(Of ComboBox)(form, "cb_fullscale").SelectedIndex = camera
                    Find(Of ComboBox)(form, "cb_mode").SelectedIndex = camera
                    Find(Of TrackBar)(form, "tb_gain").Value = 10 + camera
                    Find(Of TrackBar)(form, "tb_offset").Value = -20 - camera
                    Find(Of TextBox)(form, "txb_exptime").Text = (3000 + camera).ToString()
                    Click(form, "btn_exptime")
                Next
                For Each camera In {1, 0}
                    ' Selecting camera 1 first means the form must restore that camera's settings
                    ' rather than keep what the controls last showed.
                    devices.SelectedIndex = camera
                    Assert.Equal(camera, Find(Of ComboBox)(form, "cb_fullscale").SelectedIndex)
                    Assert.Equal(camera, Find(Of ComboBox)(form, "cb_mode").SelectedIndex)
                    Assert.Equal(10 + camera, Find(Of TrackBar)(form, "tb_gain").Value)
                    Assert.Equal(-20 - camera, Find(Of TrackBar)(form, "tb_offset").Value)
                    ' Camera 1 has -21 steps, so the label should read -21 × 1.2 = -25.2 mV, and
                    ' camera 0 should read -24.0 mV.
                    Assert.Equal((-24 - 1.2 * camera).ToString("0.0 mV"), Find(Of Label)(form, "lb_offset").Text)
                    Assert.Equal((3000 + camera).ToString(), Find(Of TextBox)(form, "txb_exptime").Text)
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub Info_ShowsTheOpenCamerasDetails_OrOnlyTheDriversError()
        WithForm(True,
            Sub(form)
                Dim boxes As New List(Of String)
                ' The timer ticks on the UI thread while the test pumps messages, collects the
                ' text of any other open form through its private msgbox_text field, and closes
                ' that form.
                Using timer As New Timer With {.Interval = 100}
                    AddHandler timer.Tick,
                        Sub()
                            ' ToArray copies the list first, because closing a form changes
                            ' Application.OpenForms during the loop.
                            For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToArray()
                                boxes.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or
                                                                      Reflection.BindingFlags.Instance).GetValue(box)))
                                box.Close()
                            Next
                        End Sub
                    timer.Start()
                    Click(form, "btn_info")
                    Assert.Equal("OK", Status(form))
                    Click(form, "btn_open")
                    Click(form, "btn_info")
                    Assert.Equal("NO DEVICE OPEN", Status(form))
                    ' Pumping for 0.3 seconds gives the timer a chance to catch any late box, so
                    ' the count of one proves the error case opened none.
                    PumpUntil(Function() False, 0.3)
                End Using
                Assert.Equal(1, boxes.Count)
                Assert.Contains("Line Camera 1 SN0000", boxes(0))
                Assert.Contains("MCU2 firmware: 200", boxes(0))
                Assert.Contains("2048 pixels", boxes(0))
            End Sub)
    End Sub

    <Fact>
    Public Sub ClosingTheWindow_ClosesTheCamera()
        WithForm(True,
            Sub(form)
                ' Closing the form must close the camera too; afterwards WithForm skips its own
                ' Close because the form is already disposed.
                form.Close()
                Assert.Equal(-1, ls_currentdeviceindex())
            End Sub)
    End Sub

End Class
