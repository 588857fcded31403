' Drives a USB line camera through the usblc32.dll functions and plots each captured line on a
' ZedGraph chart. On load, the form builds a graph with one curve and initializes the library.
' Opening a device reads its settings back into the controls through SyncParam and then starts a
' background worker. The worker pulls raw frames into the shared ccdbuf and hands each one
' synchronously to the UI thread, which turns byte pairs into pixel counts and redraws the chart.
' The control handlers send mode, state, exposure, gain, offset and full-scale changes to the
' device. Every path that opens a device first closes any device already open and stops the
' worker.
Imports System
Imports System.Threading
Imports System.Runtime.InteropServices
Imports ZedGraph

Public Class fmMain

#Region "Declarations"

    <DllImport("kernel32", EntryPoint:="RtlMoveMemory", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
        Public Shared Sub CopyMemory(ByRef Destination As UInt32, ByVal Source As UInt32, _
                       ByVal Length As Int32)
    End Sub

#Region "DLL calls"
    'example USBLC32.DLL function
    '------------------------------------------
    '------------------------------------------
    '------------------FUNCTIONS---------------
    '------------------------------------------
    '------------------------------------------
    'INTERFACE
    Private Declare Function ls_initialize Lib "usblc32.dll" (ByVal dwPipeSize As UInt32, ByVal dwPacketLength As UInt32, ByVal dwThreadClass As UInt32, ByVal iThreadPrio As Int32, ByVal pcMsgID As String) As UInt32
    'ENUMERATION
    Private Declare Function ls_enumdevices Lib "usblc32.dll" () As Int32
    ''' <summary>
    ''' The one-argument device queries here take an enumeration index, as filled into cb_devices by
    ''' btn_enum_Click, while the later get/set calls act on whichever device is currently open.
    ''' </summary>
    Private Declare Function ls_getmcu1version Lib "usblc32.dll" (ByVal Index As Int32) As UInt16   'gets SLAVE FIRMWARE VERSION
    Private Declare Function ls_getvendorname Lib "usblc32.dll" (ByVal Index As Int32) As String
    Private Declare Function ls_getproductname Lib "usblc32.dll" (ByVal Index As Int32) As String
    Private Declare Function ls_getserialnumber Lib "usblc32.dll" (ByVal Index As Int32) As String
    'DEVICE MANAGEMENT
    Private Declare Function ls_devicecount Lib "usblc32.dll" () As Byte
    Private Declare Function ls_currentdeviceindex Lib "usblc32.dll" () As Int32
    Private Declare Function ls_opendevicebyindex Lib "usblc32.dll" (ByVal Index As Int32) As UInt32
    Private Declare Function ls_opendevicebyserial Lib "usblc32.dll" (ByVal SerialNumber As String) As UInt32
    Private Declare Function ls_closedevice Lib "usblc32.dll" () As UInt32
    'DATA ROUTING
    Private Declare Function ls_waitforpipe Lib "usblc32.dll" (ByVal dwTimeOut As UInt32) As UInt32
    ''' <summary>
    ''' Fills the caller's buffer with up to dwToRead bytes and reports the count actually delivered
    ''' in dwRead; CCDThread_Task passes ccdbuf(0) so the data lands from the buffer's first element
    ''' onward.
    ''' </summary>
    Private Declare Function ls_getpipe Lib "usblc32.dll" (ByRef lpBuffer As Byte, ByVal dwToRead As UInt32, ByRef dwRead As UInt32) As UInt32
    Private Declare Function ls_setpacketlength Lib "usblc32.dll" (ByVal dwLength As UInt32) As UInt32
    Private Declare Function ls_getfps Lib "usblc32.dll" () As UInt32
    Private Declare Function ls_resetfifo Lib "usblc32.dll" () As UInt32                            'MASTER SIDE RESET

    'EEPROM INTERFACE
    Private Declare Function ls_getsensortype Lib "usblc32.dll" (ByRef wSensorType As UInt16, ByRef wPixelCount As UInt16) As UInt32
    Private Declare Function ls_geterrorstring Lib "usblc32.dll" (ByVal err As UInt32) As String

    'SETTINGS MANAGEMENT
    Private Declare Function ls_setmode Lib "usblc32.dll" (ByVal ucMode As Byte, ucTimeOut As Byte) As UInt32
    Private Declare Function ls_setstate Lib "usblc32.dll" (ByVal ucState As Byte, ucTimeOut As Byte) As UInt32
    Private Declare Function ls_setinttime Lib "usblc32.dll" (ByVal dwIntTime As UInt32, ucTimeOut As Byte) As UInt32
    Private Declare Function ls_getmcu2version Lib "usblc32.dll" (ByRef wVersion As UInt16, ucTimeOut As Byte) As UInt32 'gets the slave MCU firmware version
    Private Declare Function ls_getmcu2sensortype Lib "usblc32.dll" (ByRef wSensorType As UInt16, ucTimeOut As Byte) As UInt32 'gets the sensor type
    Private Declare Function ls_getmode Lib "usblc32.dll" (ByRef ucMode As Byte, ucTimeOut As Byte) As UInt32
    Private Declare Function ls_getstate Lib "usblc32.dll" (ByRef ucState As Byte, ucTimeOut As Byte) As UInt32
    Private Declare Function ls_getinttime Lib "usblc32.dll" (ByRef dwIntTime As UInt32, ucTimeOut As Byte) As UInt32
    Private Declare Function ls_getpacketlength Lib "usblc32.dll" (ByRef dwPacketLength As UInt32, ucTimeOut As Byte) As UInt32

    Private Declare Function ls_getsensorconfigmask Lib "usblc32.dll" (ByVal wSensorType As UInt16, ByRef wMaskAND As UInt16, ByRef wMaskOR As UInt16) As UInt32
    Private Declare Function ls_getsensormuxmask Lib "usblc32.dll" (ByVal wSensorType As UInt16, ByRef wMaskAND As UInt16, ByRef wMaskOR As UInt16) As UInt32
    ''' <summary>
    ''' Settings calls that take a ucTimeOut argument are all given 10 by the handlers below; the
    ''' ADC get/set calls take no timeout.
    ''' </summary>
    Private Declare Function ls_getsensordefaultparameter Lib "usblc32.dll" (ByVal wSensorType As UInt16, ByRef wConfig As UInt16, ByRef wMux As UInt16, ByRef wRPGA As UInt16, ByRef wROffSet As UInt16, ByRef wGPGA As UInt16, ByRef wGOffSet As UInt16, ByRef wBPGA As UInt16, ByRef wBOffSet As UInt16) As UInt32
    Private Declare Function ls_getsensorname Lib "usblc32.dll" (ByVal wSensorType As UInt16) As String
    Private Declare Function ls_savesettings Lib "usblc32.dll" () As UInt32
    Private Declare Function ls_resetsettings Lib "usblc32.dll" () As UInt32

    'ADC MANAGEMENT
    'get values
    Private Declare Function ls_getadcconfig Lib "usblc32.dll" (ByRef wConfig As UInt16) As UInt32
    Private Declare Function ls_getadcmux Lib "usblc32.dll" (ByRef wMux As UInt16) As UInt32
    Private Declare Function ls_getadcpga1 Lib "usblc32.dll" (ByRef wPGA As UInt16) As UInt32
    Private Declare Function ls_getadcpga2 Lib "usblc32.dll" (ByRef wPGA As UInt16) As UInt32
    Private Declare Function ls_getadcpga3 Lib "usblc32.dll" (ByRef wPGA As UInt16) As UInt32
    Private Declare Function ls_getadcoffset1 Lib "usblc32.dll" (ByRef wOffset As UInt16) As UInt32
    Private Declare Function ls_getadcoffset2 Lib "usblc32.dll" (ByRef wOffset As UInt16) As UInt32
    Private Declare Function ls_getadcoffset3 Lib "usblc32.dll" (ByRef wOffset As UInt16) As UInt32
    'set values
    Private Declare Function ls_setadcconfig Lib "usblc32.dll" (ByVal wConfig As UInt16) As UInt32
    Private Declare Function ls_setadcmux Lib "usblc32.dll" (ByVal wMux As UInt16) As UInt32
    Private Declare Function ls_setadcpga Lib "usblc32.dll" (ByVal wRPGA As UInt16, ByVal wGPGA As UInt16, ByVal wBPGA As UInt16) As UInt32
    Private Declare Function ls_setad3xcpga Lib "usblc32.dll" (ByVal wPGA As UInt16) As UInt32
    Private Declare Function ls_setadcpga1 Lib "usblc32.dll" (ByVal wPGA As UInt16) As UInt32
    Private Declare Function ls_setadcpga2 Lib "usblc32.dll" (ByVal wPGA As UInt16) As UInt32
    Private Declare Function ls_setadcpga3 Lib "usblc32.dll" (ByVal wPGA As UInt16) As UInt32
    'set values
    Private Declare Function ls_setadcoffset Lib "usblc32.dll" (ByVal wROffset As UInt16, ByVal wGOffset As UInt16, ByVal wBOffset As UInt16) As UInt32
    Private Declare Function ls_setadc3xoffset Lib "usblc32.dll" (ByVal wOffset As UInt16) As UInt32
    Private Declare Function ls_setadcoffset1 Lib "usblc32.dll" (ByVal wOffset As UInt16) As UInt32
    Private Declare Function ls_setadcoffset2 Lib "usblc32.dll" (ByVal wOffset As UInt16) As UInt32
    Private Declare Function ls_setadcoffset3 Lib "usblc32.dll" (ByVal wOffset As UInt16) As UInt32

    'I2C MANAGEMENT
    'SLAVE SIDE
    Private Declare Function ls_readi2c Lib "usblc32.dll" (ByVal I2C_Addr As Byte, ByRef pBuf As Byte, ByRef wLength As UInt16, ByRef wState As UInt16) As UInt32
    Private Declare Function ls_writei2c Lib "usblc32.dll" (ByVal I2C_Addr As Byte, ByRef i2cdata As Byte, ByVal wLength As UInt16, ByRef wState As UInt16) As UInt32
    Private Declare Function ls_seti2cfreq Lib "usblc32.dll" (ByVal freq As Byte) As UInt32
    Private Declare Function ls_geti2cfreq Lib "usblc32.dll" (ByRef freq As Byte) As UInt32
    Private Declare Function ls_geti2cstat Lib "usblc32.dll" (ByRef STAT As Byte) As UInt32

    Private Declare Function ls_geti2cstring Lib "wlaith1.dll" (ByVal STAT As UInt16) As String

#End Region

    'Headers
    Const RET_OK As UInt32 = 0
    'size definitions
    Const _512 = 512
    Const _1kB = 1024
    Const _2kB = 2048
    Const _4kB = 4096
    Const _8kB = 8192
    Const _16kB = 16384
    Const _32kB = 32768
    Const _64kB = 65536
    Const _128kB = 131072
    Const _256kB = 262144
    Const _512kB = 524288
    Const _1MB = 1048576
    Const _2MB = 2097152
    Const _4MB = 4194304
    Const _8MB = 8388608
    Const _16MB = 16777216
    Const _32MB = 33554432
    Const _64MB = 67108864
    Const _128MB = 134217728
    Const _256MB = 268435456
    'line camera defines
    Const PIXEL_COUNT = 2048
    ''' <summary>
    ''' One packet carries two bytes per pixel, so 4096 bytes decode into the 2048 values that
    ''' UpdateZGCMethod plots.
    ''' </summary>
    Const PACKET_LENGTH = 4096
    'time definitions
    Const _1ms = 1
    ''' <summary>
    ''' Time constants count milliseconds; _1s is the timeout handed to ls_waitforpipe.
    ''' </summary>
    Const _1s = 1000

    'Myself
    Dim CCDThread As System.Threading.Thread
    ''' <summary>
    ''' Written by the UI thread in Start_CCDThread and Stop_CCDThread and polled by the worker on
    ''' each pass of its loop; setting it True lets the loop end on its own.
    ''' </summary>
    Dim CCDThread_Abort As Boolean

    ''' <summary>
    ''' Holds the return value of ls_initialize; it is only checked once, in fmMain_Load.
    ''' </summary>
    Dim dwPrivateMsg As UInt32
    ''' <summary>
    ''' Acquisition flag kept at 0 or 1, matching bit 0 of the device state; btn_start_Click toggles
    ''' it, and SyncParam and the one-shot branches reset it.
    ''' </summary>
    Dim USBLC_Started As Byte

#End Region

    ''' <summary>
    ''' Declared with upper bound PACKET_LENGTH, so it holds 4097 bytes. The worker writes it
    ''' through ls_getpipe and the UI thread reads it in UpdateZGCMethod; the synchronous Invoke
    ''' keeps the two from overlapping.
    ''' </summary>
    Public ccdbuf(PACKET_LENGTH) As Byte  'ccd data buffer

    'thread handling
    Public Delegate Sub UpdateZGCHandler(ByVal AdwRead As UInt32) 'thread decl
    ''' <summary>
    ''' Runs on the UI thread. It rebuilds curve 0 from the first AdwRead bytes of ccdbuf, one point
    ''' per little-endian byte pair. For AdwRead = 4096, loopCount steps 0, 2, … 4094, which gives
    ''' points i = 0 … 2047. AdwRead must be at least 1, because AdwRead - 1 is unsigned; the worker
    ''' only calls this with a positive count.
    ''' </summary>
    Public Sub UpdateZGCMethod(ByVal AdwRead As UInt32)
        zg1.GraphPane.CurveList(0).Clear()
        Dim curve As LineItem
        Dim list As IPointListEdit
        Dim loopCount As UInt32 = 0
        Dim i As UInt32 = 0
        If zg1.GraphPane.CurveList.Count <= 0 Then : Exit Sub : End If
        curve = zg1.GraphPane.CurveList(0)
        If (TypeOf curve Is LineItem) = False Then : Exit Sub : End If
        list = curve.Points
        If list Is Nothing = True Then : Exit Sub : End If

        Do While loopCount <= (AdwRead - 1)
            'convert the 2 bytes to int16 and so to double 
            list.Add(i, BitConverter.ToUInt16(ccdbuf, loopCount))
            i = i + 1
            loopCount = loopCount + 2
        Loop

        With Me.zg1
            .AxisChange()
            .Invalidate()
        End With
        ' In one-shot mode the device delivers a single frame, so after drawing it the form shows
        ' acquisition as stopped again.
        If cb_mode.SelectedIndex = 0 Then
            USBLC_Started = &H0
            btn_start.Text = "Start"
        End If
    End Sub

    ''' <summary>
    ''' Worker loop, started by Start_CCDThread. When a frame is waiting, it is copied into ccdbuf
    ''' and drawn. Otherwise the worker blocks up to one second for new data. The loop ends when
    ''' CCDThread_Abort is set or when ls_waitforpipe returns 6.
    ''' </summary>
    Private Sub CCDThread_Task()
        Dim pipe_content_size As UInt32
        Dim ldwRetVal As UInt32
        Do While CCDThread_Abort = False
            With Me
                ldwRetVal = ls_getpipe(ccdbuf(0), PACKET_LENGTH, pipe_content_size)
                ' Both comparisons are evaluated because And does not short-circuit; a non-OK
                ' result or an empty read falls through to the wait branch.
                If ldwRetVal = RET_OK And pipe_content_size > 0 Then
                    ' Invoke blocks the worker until UpdateZGCMethod finishes, so the next
                    ' ls_getpipe cannot overwrite ccdbuf while it is being converted. If no invoke
                    ' is required, the frame is not drawn.
                    If .zg1.InvokeRequired = True Then
                        Dim d As New UpdateZGCHandler(AddressOf UpdateZGCMethod)
                        .Invoke(d, New Object() {pipe_content_size})
                    End If
                Else
                    If ls_waitforpipe(_1s) = 6 Then  ' the executing thread waits max _1s for new data...
                        Exit Do
                    End If
                End If
            End With
        Loop
    End Sub

    ''' <summary>
    ''' Keeps at most one worker: an existing live thread is left running. The abort flag is cleared
    ''' before Start so the new loop does not exit at once. As a background thread, it does not keep
    ''' the process alive when the form closes.
    ''' </summary>
    Private Sub Start_CCDThread()
        If Not CCDThread Is Nothing Then
            If CCDThread.IsAlive = True Then
                Exit Sub
            End If
        End If
        CCDThread = New System.Threading.Thread(AddressOf Me.CCDThread_Task)
        With CCDThread
            .IsBackground = True
            CCDThread_Abort = False
            .Start()
        End With
    End Sub

    ''' <summary>
    ''' Asks the worker to stop and waits for it to end. The wait pumps messages with DoEvents
    ''' because the worker may be blocked in Invoke waiting on this UI thread; a bare spin would
    ''' never let that call finish. The wait can last about a second while the worker sits in
    ''' ls_waitforpipe.
    ''' </summary>
    Private Sub Stop_CCDThread()
        If Not CCDThread Is Nothing Then
            If CCDThread.IsAlive = True Then CCDThread_Abort = True
            While CCDThread.IsAlive = True
                System.Windows.Forms.Application.DoEvents()
            End While
            ' delete the curent thread object from the RAM memory
            CCDThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Sets up the single curve that UpdateZGCMethod later refills through CurveList(0). It starts
    ''' with PIXEL_COUNT + 1 zero points (x = 0 … 2048, inclusive) and axes sized for pixel index
    ''' and 16-bit counts.
    ''' </summary>
    Private Sub CreateGraph(ByVal zgc As ZedGraphControl)

        'get the graphpane object
        Dim myPane As GraphPane = zgc.GraphPane

        'set various graphpane characteristics for our application
        myPane.Title.Text = "USB Line Camera"
        myPane.XAxis.Title.Text = "Pixel"
        myPane.YAxis.Title.Text = "Counts"

        Dim list As New PointPairList()
        Dim i As Double

        'Init the datapoints
        For i = 0 To PIXEL_COUNT     'zero out the points
            list.Add(i, 0)
        Next

        'Create a linepoint and add it to the GraphPane
        Dim Scan1 As LineItem = myPane.AddCurve("", list, Color.Blue, SymbolType.None)
        With Scan1
            .Symbol.Fill = New Fill(Color.White)
        End With


        'fill plot area
        myPane.Chart.Fill = New Fill(Color.White, Color.LightGoldenrodYellow, 45.0F)

        'fill pane
        myPane.Fill = New Fill(Color.White, Color.FromArgb(220, 220, 255), 45.0F)

        'Set maximum scale
        zgc.GraphPane.XAxis.Scale.Max = PIXEL_COUNT
        zgc.GraphPane.YAxis.Scale.Max = 0
        zgc.GraphPane.YAxis.Scale.Max = 65536

        ' AxisChange recalculates the axis layout after the scale and curve changes above.
        zgc.AxisChange()

    End Sub

    ''' <summary>
    ''' Builds the graph and initializes the library before any device is opened.
    ''' </summary>
    Private Sub fmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CreateGraph(zg1)
        'Private message identification
        Dim appname As String = "VB2008_USBLC_EXAM"

        'set initial conditions
        RemoveHandler cb_mode.SelectedIndexChanged, AddressOf cb_mode_SelectedIndexChanged
        cb_mode.SelectedIndex = 2    '0ne_shot default, set in LS_initialize
        AddHandler cb_mode.SelectedIndexChanged, AddressOf cb_mode_SelectedIndexChanged

        RemoveHandler cb_fullscale.SelectedIndexChanged, AddressOf cb_fullscale_SelectedIndexChanged
        cb_fullscale.SelectedIndex = 0      '2V
        AddHandler cb_fullscale.SelectedIndexChanged, AddressOf cb_fullscale_SelectedIndexChanged

        dwPrivateMsg = ls_initialize(_64MB, PACKET_LENGTH, 32, 0, appname)

        If dwPrivateMsg <> RET_OK Then
            slb1.Text = "APPLICATION INITIALIZED"
        Else
            slb1.Text = "APPLICATION NOT INITIALIZED"
        End If
    End Sub

    ''' <summary>
    ''' Handles both Leave and FormClosed. The device is closed only if one is open, that is, when
    ''' the current device index is not negative.
    ''' </summary>
    Private Sub fmMain_Leave(sender As Object, e As System.EventArgs) Handles MyBase.Leave, MyBase.FormClosed
        If ls_currentdeviceindex() >= 0 Then
            'close the device before leaving!!!
            ls_closedevice()
            Stop_CCDThread()
        End If
    End Sub

    ''' <summary>
    ''' Closes any open device, lists every attached device as product name plus serial number, then
    ''' opens the first one. A successful open syncs the controls from the device before starting
    ''' the worker.
    ''' </summary>
    Private Sub btn_enum_Click(sender As Object, e As System.EventArgs) Handles btn_enum.Click

        If ls_currentdeviceindex() >= 0 Then
            'close the device before leaving!!!
            ls_closedevice()
            Stop_CCDThread()
            btn_open.Text = "Open Device"
        End If

        'enumerate devices
        Dim nrdev As UInt16
        nrdev = ls_enumdevices()
        cb_devices.Items.Clear()

        If nrdev > 0 Then
            Dim n As Integer
            For n = 0 To nrdev - 1
                cb_devices.Items.Add(ls_getproductname(n) & " " & ls_getserialnumber(n))
            Next
            'now must be opened the device that was enumerated, the first one the CB_Devices list
            Dim nRes As UInt32
            nRes = ls_opendevicebyindex(0)
            If nRes = RET_OK Then
                '########################################################
                SyncParam()       'is called because of the loading of the 
                '########################################################
                Start_CCDThread()
                ' The handler is detached so that selecting entry 0 here does not reopen the
                ' device that was just opened.
                RemoveHandler cb_devices.SelectedIndexChanged, AddressOf Me.cb_devices_SelectedIndexChanged
                cb_devices.SelectedIndex = 0  'first one
                AddHandler cb_devices.SelectedIndexChanged, AddressOf Me.cb_devices_SelectedIndexChanged

                btn_open.Text = "Close Device"
                slb1.Text = "DEVICE >>" & ls_getproductname(0) & " " & ls_getserialnumber(0) & "<< OPENNED"
            Else
                slb1.Text = ls_geterrorstring(nRes)
            End If
        Else
            slb1.Text = "NO DEVICES ATTACHED"
        End If


    End Sub

    ''' <summary>
    ''' Switching the selection closes the current device, stops the worker, and opens the newly
    ''' selected entry by its list index, which matches its enumeration index.
    ''' </summary>
    Private Sub cb_devices_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cb_devices.SelectedIndexChanged
        If ls_currentdeviceindex() >= 0 Then
            'close the device before leaving!!!
            ls_closedevice()
            Stop_CCDThread()
            btn_open.Text = "Open Device"
        End If
        Dim nRes As UInt32
        nRes = ls_opendevicebyindex(cb_devices.SelectedIndex)

        If nRes = RET_OK Then
            '########################################################
            SyncParam()       'is called because of the loading of the 
            '########################################################
            Start_CCDThread()
            btn_open.Text = "Close Device"
            slb1.Text = "DEVICE >>" & ls_getserialnumber(cb_devices.SelectedIndex) & "<< OPENNED"
        Else
            btn_open.Text = "Open Device"
            slb1.Text = ls_geterrorstring(nRes)
        End If

    End Sub

    ''' <summary>
    ''' Toggles between closing the open device and opening the one selected in cb_devices, using
    ''' the same sync-then-start order as the other open paths.
    ''' </summary>
    Private Sub btn_open_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_open.Click

        If ls_currentdeviceindex() >= 0 Then
            'close the device before leaving!!!
            ls_closedevice()
            Stop_CCDThread()
            btn_open.Text = "Open Device"
        Else
            Dim nRes As UInt32
            nRes = ls_opendevicebyindex(cb_devices.SelectedIndex)

            If nRes = RET_OK Then
                '########################################################
                SyncParam()       'is called because of the loading of the 
                '########################################################
                Start_CCDThread()
                btn_open.Text = "Close Device"
                slb1.Text = "DEVICE >>" & ls_getserialnumber(cb_devices.SelectedIndex) & "<< OPENNED"
            Else
                btn_open.Text = "Open Device"
                slb1.Text = ls_geterrorstring(nRes)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Not on a Byte flips every bit, and And &amp;H1 keeps bit 0, so 0 becomes 255 And 1 = 1 and 1
    ''' becomes 254 And 1 = 0. If the device rejects the new state, the same toggle runs again to
    ''' restore the previous value.
    ''' </summary>
    Private Sub btn_start_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_start.Click
        Dim ldwResult As UInt32
        USBLC_Started = Not (USBLC_Started) And &H1
        ldwResult = ls_setstate(USBLC_Started, 10)
        If ldwResult = RET_OK Then
            If USBLC_Started = 1 Then
                btn_start.Text = "Stop"
            Else
                btn_start.Text = "Start"
            End If
        Else
            USBLC_Started = Not (USBLC_Started) And &H1
        End If
        slb1.Text = ls_geterrorstring(ldwResult)
    End Sub

    Private Sub cb_mode_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cb_mode.SelectedIndexChanged
        Dim ldwResult As UInt32
        ' The combo index is sent as the device mode byte. Only a successful switch to index 0
        ' changes the start button.
        ldwResult = ls_setmode(cb_mode.SelectedIndex, 10)
        If ldwResult = RET_OK Then
            If cb_mode.SelectedIndex = 0 Then  'set to one shot mode
                USBLC_Started = &H0
                btn_start.Text = "Start"
            End If
        End If
        slb1.Text = ls_geterrorstring(ldwResult)
    End Sub

    Private Sub btn_exptime_Click(sender As Object, e As System.EventArgs) Handles btn_exptime.Click
        Dim ldwResult As UInt32
        ' CInt throws on empty or non-numeric text, and a negative number fails the UInt32
        ' conversion: such text is refused in the status bar. The value is in µs, per the label.
        Dim usi As UInt32
        Try
            usi = CType(CInt(txb_exptime.Text), UInt32)
        Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            slb1.Text = "INVALID EXPOSURE TIME"
            Exit Sub
        End Try
        ldwResult = ls_setinttime(usi, 10)
        slb1.Text = ls_geterrorstring(ldwResult)
    End Sub

    ''' <summary>
    ''' Sends the slider value as PGA 1 and shows the gain as 6 / (1 + 5·(63 − v)/63). This runs
    ''' from 1 V/V at v = 0 to 6 V/V at v = 63. For v = 31, it gives 6 / (1 + 5·32/63) ≈ 6 / 3.5397
    ''' ≈ 1.6951 V/V.
    ''' </summary>
    Private Sub tb_gain_ValueChanged(sender As Object, e As System.EventArgs) Handles tb_gain.ValueChanged
        Dim ldwResult As UInt32
        Dim gainf As Single
        ldwResult = ls_setadcpga1(tb_gain.Value)
        slb1.Text = ls_geterrorstring(ldwResult)
        gainf = CSng(6.0 / (1.0 + 5.0 * ((63 - tb_gain.Value) / 63.0)))
        lb_gain.Text = gainf.ToString("0.0000 V/V")
    End Sub

    Private Sub tb_offset_ValueChanged(sender As Object, e As System.EventArgs) Handles tb_offset.ValueChanged
        Dim ldwResult As UInt32
        Dim offsetf As Single
        Dim offsetus As UInt16
        Dim signus As UInt16

        ' Each slider step is 1.2 mV, and the label is clamped to ±300 mV, which a slider value of
        ' ±250 reaches.
        offsetf = tb_offset.Value * 1.2  'mV
        If offsetf < -300 Then offsetf = -300
        If offsetf > 300 Then offsetf = 300

        lb_offset.Text = offsetf.ToString("0.0 mV")
        ' The offset is sent as sign-magnitude, with the magnitude in the low bits and bit 8 set
        ' for negative values. For example, −100 gives &H64 Or &H100 = &H164, shown as −120.0 mV.
        offsetus = CType(Math.Abs(tb_offset.Value), UInt16)
        If (tb_offset.Value < 0) Then
            signus = &H100   'bit 8 as sign
        Else
            signus = &H0
        End If
        offsetus = offsetus Or signus
        'OFF_CAL[8..0]. OFF_CAL[8] is the sign bit that indicates the sign of the offset value input. If OFF_CAL[8] = 1, the value is negative; if OFF_CAL[8] = 0, the value is positive. The value range for OFF_CAL[7:0] is between 0 and 255.
        ldwResult = ls_setadcoffset1(offsetus)
        slb1.Text = ls_geterrorstring(ldwResult)
    End Sub

    Private Sub cb_fullscale_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cb_fullscale.SelectedIndexChanged
        Dim ldwResult As UInt32
        ' The full-scale choice occupies bit 7 of the ADC config word, so index 1 sends &H80 and
        ' index 0 sends 0. Every other bit of the word sent is zero. SyncParam reads the same bit
        ' back.
        ldwResult = ls_setadcconfig(cb_fullscale.SelectedIndex << &H7)
        slb1.Text = ls_geterrorstring(ldwResult)
    End Sub

    ''' <summary>
    ''' The info box appears only if the slave firmware version can be read. It combines the
    ''' enumeration strings for the current index, both firmware versions in hexadecimal, and the
    ''' sensor name and pixel count.
    ''' </summary>
    Private Sub btn_info_Click(sender As Object, e As System.EventArgs) Handles btn_info.Click
        Dim ldwResult As UInt32
        Dim wVersion As UInt16
        Dim wSensorType As UInt16
        Dim wPixelCount As UInt16
        Dim n As Int32 = ls_currentdeviceindex()
        ldwResult = ls_getmcu2version(wVersion, 10)
        If ldwResult = RET_OK Then
            ls_getsensortype(wSensorType, wPixelCount)
            MessageBox.Show(ls_getvendorname(n) & " " & ls_getproductname(n) & " " & ls_getserialnumber(n) & vbCrLf & _
                            "MCU1 firmware: " & Hex(ls_getmcu1version(n)) & vbCrLf & _
                            "MCU2 firmware: " & Hex(wVersion) & vbCrLf & _
                            "Sensor: " & ls_getsensorname(wSensorType) & ", " & wPixelCount & " pixels", "Info")
        End If
        slb1.Text = ls_geterrorstring(ldwResult)
    End Sub

    ''' <summary>
    ''' Copies the open device's settings into the controls, each with its change handler detached
    ''' so that the update is not sent back to the device. Each read is independent: a failed read
    ''' leaves that control unchanged and the sequence goes on with the next setting. It runs after
    ''' every successful open and before the worker starts.
    ''' </summary>
    Private Sub SyncParam()
        Dim ldwResult As UInt32
        Dim uslin As UInt16
        Dim ldwIntTime As UInt32
        Dim byt1 As Byte
        Dim offset_cal_filt As Int32
        Dim gainf As Single

        'adcconfig has priority since it determines the full scale
        ldwResult = ls_getadcconfig(uslin)
        If ldwResult = RET_OK Then
            RemoveHandler cb_fullscale.SelectedIndexChanged, AddressOf Me.cb_fullscale_SelectedIndexChanged
            ' Only bit 7 is kept, matching the encoding in cb_fullscale_SelectedIndexChanged, so
            ' the index is always 0 or 1.
            cb_fullscale.SelectedIndex = (uslin >> 7) And &H1
            AddHandler cb_fullscale.SelectedIndexChanged, AddressOf Me.cb_fullscale_SelectedIndexChanged
        End If

        'actualizes the gain
        ldwResult = ls_getadcpga1(uslin)
        If ldwResult = RET_OK Then
            ' Same gain formula as tb_gain_ValueChanged, clamped to 1–6 V/V so that a PGA value
            ' above 63 cannot show an out-of-range gain.
            gainf = CSng(6.0 / (1.0 + 5.0 * ((63 - uslin) / 63.0)))
            If gainf < 1.0F Then gainf = 1.0F
            If gainf > 6.0F Then gainf = 6.0F

            lb_gain.Text = gainf.ToString("0.0000 V/V")
            RemoveHandler tb_gain.ValueChanged, AddressOf Me.tb_gain_ValueChanged
            tb_gain.Value = uslin
            AddHandler tb_gain.ValueChanged, AddressOf Me.tb_gain_ValueChanged
        End If

        'actualizes the offset 
        ldwResult = ls_getadcoffset1(uslin)  ' this is the main offset starting point
        If ldwResult = RET_OK Then
            'offset_cal[8..0]. offset_cal[8] is the sign bit that indicates the sign of the offset value input. If offset_cal[8] = 1, the value is negative; if offset_cal[8] = 0, the value is positive. The value range for offset_cal[7:0] is between 0 and 255.
            offset_cal_filt = uslin And &HFF  '2^8
            If (uslin And &H100) = &H100 Then
                offset_cal_filt = offset_cal_filt * -1
            End If
            gainf = CSng(offset_cal_filt * 1.2)  'offset_resolution
            If gainf < -300 Then gainf = -300
            If gainf > 300 Then gainf = 300
            lb_offset.Text = gainf.ToString("0.0 mV")
            RemoveHandler tb_offset.ValueChanged, AddressOf Me.tb_offset_ValueChanged
            tb_offset.Value = offset_cal_filt
            AddHandler tb_offset.ValueChanged, AddressOf Me.tb_offset_ValueChanged
        End If

        'actualizes the integration time
        ldwResult = ls_getinttime(ldwIntTime, 10)
        If ldwResult = RET_OK Then
            txb_exptime.Text = ldwIntTime.ToString
        End If

        'actualizes the state
        ldwResult = ls_getstate(byt1, 10)
        If ldwResult = RET_OK Then
            ' Only bit 0 of the state byte counts as running, so the start button text follows it.
            USBLC_Started = byt1 And &H1
            If USBLC_Started = 0 Then
                btn_start.Text = "Start"
            Else
                btn_start.Text = "Stop"
            End If
        End If

        'actualizes the mode
        ldwResult = ls_getmode(byt1, 10)
        If ldwResult = RET_OK Then
            RemoveHandler cb_mode.SelectedIndexChanged, AddressOf Me.cb_mode_SelectedIndexChanged
            ' The low two bits of the mode byte become the combo index, which is 0 to 3.
            cb_mode.SelectedIndex = byt1 And &H3
            AddHandler cb_mode.SelectedIndexChanged, AddressOf Me.cb_mode_SelectedIndexChanged
        End If

    End Sub

End Class
