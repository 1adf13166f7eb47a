<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the real form with the HID_SICL stand-in over a sensor folder made by each test.
''' </summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh random folder under the temp path for each test instance, so sensor files from one
    ''' test never show up in another.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Collects console output; the stub writes each command it receives as "path: command", so
    ''' this becomes the log of what the form sent.
    ''' </summary>
    Private ReadOnly sent As New StringWriter()
    Private ReadOnly stdout As TextWriter = Console.Out
    Private form As frmPersonaAssistant

    ''' <summary>
    ''' Environment variables and Console.Out are shared by the whole process, which is why the
    ''' assembly turns off parallel test runs. Each test points the stub at its own empty folder
    ''' before the form exists, so the form finds only the sensors that the test adds.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(folder)
        Environment.SetEnvironmentVariable("HID_SICL_SENSORS", folder)
        Console.SetOut(sent)
    End Sub

    ''' <summary>
    ''' Restores the saved console writer so later output is not captured, then deletes the folder
    ''' recursively together with its sensor files.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If form IsNot Nothing AndAlso Not form.IsDisposed Then form.Close()
        Console.SetOut(stdout)
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Writes a sensor file in the stub's key=value format with type 1 and a fixed manufacturer;
    ''' persona entries are appended as given. The stub numbers sensors by ordinal file name, so "a"
    ''' becomes 1 and "b" becomes 2.
    ''' </summary>
    Private Function AddSensor(name As String, version As String, model As String, ParamArray persona As String()) As String
        Dim sensorPath As String = Path.Combine(folder, name)
        File.WriteAllLines(sensorPath, {"type=1", "version=" & version, "manufacturer=Acme Sensors", "model=" & model}.Concat(persona))
        Return sensorPath
    End Function

    ''' <summary>
    ''' DoEvents handles messages queued while the form is shown, so a test can read the device list
    ''' straight after this call.
    ''' </summary>
    Private Sub Start()
        form = New frmPersonaAssistant()
        form.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The stub's plug, unplug and reboot events reach the form through the watcher's synchronizing
    ''' object or BeginInvoke, so they run only while messages are pumped. After 5 seconds the loop
    ''' gives up without failing, and the assertion that follows reports the failure.
    ''' </summary>
    Private Sub PumpUntil(condition As Func(Of Boolean))
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do Until condition() OrElse watch.ElapsedMilliseconds > 5000
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>Runs action, answering each message box that it shows; returns their texts.</summary>
    Private Function Answering(answer As DialogResult, action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.DialogResult = DialogResult.None).ToList()
                    texts.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                    box.DialogResult = answer
                Next
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return texts
    End Function

    ''' <summary>
    ''' Changing the selection runs the form's selection handler, which may show boxes; these are
    ''' confirmed with OK and their texts returned.
    ''' </summary>
    Private Function Pick(index As Integer) As List(Of String)
        Return Answering(DialogResult.OK, Sub() form.cboDeviceList.SelectedIndex = index)
    End Function

    ''' <summary>
    ''' RemoveEmptyEntries drops the empty piece after the last newline. Tests clear the log before
    ''' an action so that only the commands of that action remain.
    ''' </summary>
    Private Function Commands() As String()
        Return sent.ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub RefreshListsEachSensorAsNumberNameTypePath()
        Dim first As String = AddSensor("a", "0.99.158_2", "PWR-6GHZ,1001,0.99.158,1234,100")
        Start()
        Assert.Equal({"1, PWR-6GHZ, 1, " & first}, form.cboDeviceList.Items.Cast(Of String))

        ' The second sensor is listed as MINE, the first comma field of its persona model, because
        ' the stub's idevinfo prefers persona.model over model.
        Dim second As String = AddSensor("b", "1.0.0", "PWR-18GHZ,1002,1.0.0,1234,200", "persona.model=MINE,9,1,1,1")
        form.cmdRefreshList.PerformClick()
        Assert.Equal({"1, PWR-6GHZ, 1, " & first, "2, MINE, 1, " & second}, form.cboDeviceList.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub PluggingAndUnpluggingRefreshesTheList()
        AddSensor("a", "1.0.0", "PWR-6GHZ,1001,1.0.0,1234,100")
        Start()
        Dim plugged As String = AddSensor("b", "1.0.0", "PWR-18GHZ,1002,1.0.0,1234,200")
        PumpUntil(Function() form.cboDeviceList.Items.Count = 2)
        Assert.Equal(2, form.cboDeviceList.Items.Count)

        File.Delete(plugged)
        PumpUntil(Function() form.cboDeviceList.Items.Count = 1)
        Assert.Equal(1, form.cboDeviceList.Items.Count)
    End Sub

    <Fact>
    Public Sub PickingACurrentSensorShowsItsDefaultsAndEnablesSetAndClear()
        AddSensor("a", "0.99.157", "OLD,1000,0.99.157,1234,90")
        AddSensor("b", "0.99.158_2", "PWR-6GHZ,1001,0.99.158,1234,100")
        Start()
        ' The first pick is refused with a box because its firmware is 0.99.157. The second pick
        ' must still show no box, fill the fields and enable both buttons.
        Pick(0)
        Assert.Empty(Pick(1))

        Assert.Equal({"Acme Sensors", "PWR-6GHZ", "1001", "0.99.158", "1234", "100"},
                     {form.txtDefMfg.Text, form.txtDefModel.Text, form.txtDefSN.Text, form.txtDefFW.Text, form.txtDefVID.Text, form.txtDefPID.Text})
        ' The proposed persona copies the defaults except the PID, which is one higher: 100
        ' becomes 101.
        Assert.Equal({"Acme Sensors", "PWR-6GHZ", "1001", "0.99.158", "1234", "101"},
                     {form.txtPersMfg.Text, form.txtPersModel.Text, form.txtPersSN.Text, form.txtPersFW.Text, form.txtPersVID.Text, form.txtPersPID.Text})
        Assert.True(form.cmdSetPersona.Enabled AndAlso form.cmdClearPersona.Enabled)
    End Sub

    <Fact>
    Public Sub SetSendsThePersonaThenColdBootsAndTheListNamesTheNewModel()
        Dim sensorPath As String = AddSensor("a", "1.0.0", "PWR-6GHZ,1001,1.0.0,1234,100")
        Start()
        Pick(0)
        form.txtPersMfg.Text = "My Co"
        form.txtPersModel.Text = "NEW-1"
        sent.GetStringBuilder().Clear()

        Dim texts As List(Of String) = Answering(DialogResult.OK, Sub() form.cmdSetPersona.PerformClick())
        Assert.StartsWith("WARNING", Assert.Single(texts))
        ' The manufacturer, model, serial and firmware are sent in quotes, while VID and PID are
        ' not. The stub strips the quotes, stores the persona in the file, and on the cold boot
        ' raises its event, after which the list shows NEW-1.
        Assert.Equal({sensorPath & ": SYST:PERS:MAN ""My Co""",
                      sensorPath & ": SYST:PERS:MOD ""NEW-1"",""1001"",""1.0.0"",1234,101",
                      sensorPath & ": DIAG:BOOT:COLD"}, Commands())
        PumpUntil(Function() form.cboDeviceList.Items.Contains("1, NEW-1, 1, " & sensorPath))
        Assert.Equal({"1, NEW-1, 1, " & sensorPath}, form.cboDeviceList.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub ClearDropsThePersonaAndReboots()
        ' The sensor starts with a persona. The two DEF commands make the stub remove it from the
        ' file, so after the reboot the list shows the default model again.
        Dim sensorPath As String = AddSensor("a", "1.0.0", "PWR-6GHZ,1001,1.0.0,1234,100", "persona.manufacturer=My Co", "persona.model=NEW-1,1,1,1,1")
        Start()
        Pick(0)
        sent.GetStringBuilder().Clear()

        Answering(DialogResult.OK, Sub() form.cmdClearPersona.PerformClick())
        Assert.Equal({sensorPath & ": SYST:PERS:MAN:DEF", sensorPath & ": SYST:PERS:MOD:DEF", sensorPath & ": DIAG:BOOT:COLD"}, Commands())
        PumpUntil(Function() form.cboDeviceList.Items.Contains("1, PWR-6GHZ, 1, " & sensorPath))
        Assert.Equal({"1, PWR-6GHZ, 1, " & sensorPath}, form.cboDeviceList.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub IDBlinksTheSelectedSensorThreeTimes()
        Dim sensorPath As String = AddSensor("a", "1.0.0", "PWR-6GHZ,1001,1.0.0,1234,100")
        Start()
        Pick(0)
        sent.GetStringBuilder().Clear()

        ' No box is expected here. The stub logs one "blinks its LED" line for each SYST:BLIN it
        ' receives.
        form.cmdID.PerformClick()
        Assert.Equal(3, Commands().Count(Function(line) line = sensorPath & " blinks its LED"))
    End Sub

    <Theory>
    <InlineData("0.99.157", False)>
    <InlineData("0.99.158_7", True)>
    <InlineData("0.100.0", True)>
    <InlineData("1.0.0", True)>
    Public Sub FirmwareFrom0_99_158IsAccepted(version As String, accepted As Boolean)
        AddSensor("a", version, "PWR-6GHZ,1001,1.0.0,1234,100")
        Start()
        ' The button starts in the opposite state to the expected result, so the assertions show
        ' that the pick itself set it.
        form.cmdSetPersona.Enabled = Not accepted

        Dim texts As List(Of String) = Pick(0)
        ' "0.100.0" is accepted although it sorts before "0.99.158" as text, so the comparison is
        ' numeric per part. The "_7" suffix does not prevent acceptance.
        Assert.Equal(accepted, texts.Count = 0)
        Assert.Equal(accepted, form.cmdSetPersona.Enabled)
        Assert.Equal(accepted, form.cmdClearPersona.Enabled)
        Assert.Equal(If(accepted, "PWR-6GHZ", ""), form.txtDefModel.Text)
        If Not accepted Then Assert.StartsWith("Version must be 0.99.158 or greater", texts.Single())
    End Sub

    <Fact>
    Public Sub AModelReplyWithoutVidAndPidEndsTheProgram()
        ' The model reply has only three comma fields, without VID and PID; the box is answered
        ' and the form ends up closed.
        AddSensor("a", "1.0.0", "PWR-6GHZ,1001,1.0.0")
        Start()

        Assert.StartsWith("Sensor firmware upgrade required", Pick(0).Single())
        Assert.True(form.IsDisposed)
    End Sub

    <Theory>
    <InlineData("txtPersMfg", "", "Please check your inputs")>
    <InlineData("txtPersModel", " M1", "Please check your inputs")>
    <InlineData("txtPersSN", "S1 ", "Please check your inputs")>
    <InlineData("txtPersFW", "1#0", "Please check your inputs")>
    <InlineData("txtPersFW", "1*0", "Please check your inputs")>
    <InlineData("txtPersVID", "0x1A", "Please ensure custom VID and PID are in numbers")>
    <InlineData("txtPersPID", "65536", "Please ensure custom VID and PID are in range")>
    <InlineData("txtPersVID", "-1", "Please ensure custom VID and PID are in range")>
    <InlineData("txtPersPID", "5592", "Please ensure custom VID is not 6669")>
    <InlineData("txtPersPID", "24560", "Please ensure custom VID is not 6669")>
    Public Sub SetRefusesInvalidInputAndSendsNothing(field As String, value As String, message As String)
        ' The sensor's own VID is 6669, and the persona fields start from the defaults. Each row
        ' changes one field, so the VID rule is hit when the PID holds 5592 or 24560 while the VID
        ' stays 6669.
        AddSensor("a", "1.0.0", "PWR-6GHZ,1001,1.0.0,6669,100")
        Start()
        Pick(0)
        form.Controls.Find(field, True).Single().Text = value
        sent.GetStringBuilder().Clear()

        Assert.StartsWith(message, Answering(DialogResult.OK, Sub() form.cmdSetPersona.PerformClick()).Single())
        ' A refused input must be caught before anything is sent to the sensor.
        Assert.Empty(Commands())
    End Sub

    <Fact>
    Public Sub CancelOnSetOrClearSendsNothing()
        AddSensor("a", "1.0.0", "PWR-6GHZ,1001,1.0.0,1234,100")
        Start()
        Pick(0)
        sent.GetStringBuilder().Clear()

        ' Cancel on the one confirmation box of each button must stop all commands.
        Assert.Single(Answering(DialogResult.Cancel, Sub() form.cmdSetPersona.PerformClick()))
        Assert.Single(Answering(DialogResult.Cancel, Sub() form.cmdClearPersona.PerformClick()))
        Assert.Empty(Commands())
    End Sub

    <Fact>
    Public Sub TheHelpPdfThatSensorInfoOpensIsBesideTheProgram()
        ' ReadAllText throws if the file is missing; "%PDF-" is the signature that starts every
        ' PDF file.
        Dim pdf As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PersonaAssistant.pdf")
        Assert.StartsWith("%PDF-", File.ReadAllText(pdf))
    End Sub

End Class
