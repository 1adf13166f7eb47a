' Stand-in for the sensor maker's USB interface library HID_SICL. It drives no USB device: the
' connected sensors are the files in the folder named by the environment variable
' HID_SICL_SENSORS, in order of file name and numbered from 1. A sensor file holds key=value
' lines: type, version, manufacturer, model (model,serial,firmware,vid,pid) and, once a persona
' is set, persona.manufacturer and persona.model. Each command a sensor receives is written to
' standard output with the sensor's path.
Namespace HID_SICL

    Public Class HID_SICL

        Public Event DeviceAddedOrRemoved()

        Private sensorPaths As String() = {}
        Private replies As New Dictionary(Of String, String)
        Private notifyForm As Form
        Private watcher As FileSystemWatcher

        Private Shared Function SensorFolder() As String
            Dim folder As String = Environment.GetEnvironmentVariable("HID_SICL_SENSORS")
            If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then Return Nothing
            Return folder
        End Function

        Public Sub iinit()
            irefresh()
        End Sub

        Public Sub iclose()
            sensorPaths = {}
            replies.Clear()
        End Sub

        Public Function irefresh() As Boolean
            Dim folder As String = SensorFolder()
            If folder Is Nothing Then
                sensorPaths = {}
                Return False
            End If
            sensorPaths = Directory.GetFiles(folder).OrderBy(Function(p) Path.GetFileName(p), StringComparer.Ordinal).ToArray()
            Return True
        End Function

        Public Function idevcount() As Integer
            Return sensorPaths.Length
        End Function

        ''' <summary>Name is the model number, the persona's where one is set.</summary>
        Public Function idevinfo(id As Integer, ByRef name As String, ByRef type As Short, ByRef devPath As String) As Boolean
            If id < 1 OrElse id > sensorPaths.Length Then Return False
            devPath = sensorPaths(id - 1)
            Dim sensor As Dictionary(Of String, String) = ReadSensor(devPath)
            Dim model As String = Nothing
            If Not sensor.TryGetValue("persona.model", model) Then model = sensor("model")
            name = model.Split(","c)(0)
            type = CShort(sensor("type"))
            Return True
        End Function

        Public Sub RegisterMeForAllNotifications(form As Form, notificationHandle As IntPtr)
            notifyForm = form
            Dim folder As String = SensorFolder()
            If folder Is Nothing Then Return
            watcher = New FileSystemWatcher(folder) With {.SynchronizingObject = form}
            AddHandler watcher.Created, AddressOf SensorPluggedOrUnplugged
            AddHandler watcher.Deleted, AddressOf SensorPluggedOrUnplugged
            watcher.EnableRaisingEvents = True
        End Sub

        Private Sub SensorPluggedOrUnplugged(sender As Object, e As FileSystemEventArgs)
            RaiseEvent DeviceAddedOrRemoved()
        End Sub

        Public Sub iwrite(id As Integer, buf As String, datalen As Integer, endi As Integer, ByRef actualcnt As Integer)
            Dim devPath As String = sensorPaths(id - 1)
            Dim command As String = buf.Substring(0, datalen)
            Console.WriteLine(devPath & ": " & command)

            Dim sensor As Dictionary(Of String, String) = ReadSensor(devPath)
            Dim header As String = command.Split(" "c)(0)
            ' Values as sent, without their quotes.
            Dim values As String = command.Substring(header.Length).Trim().Replace("""", "")
            Select Case header
                Case "SERV:VERS:SYST?" : replies(devPath) = sensor("version")
                Case "SYST:PERS:MAN:DEF?" : replies(devPath) = sensor("manufacturer")
                Case "SYST:PERS:MOD:DEF?" : replies(devPath) = sensor("model")
                Case "SYST:PERS:MAN" : sensor("persona.manufacturer") = values
                Case "SYST:PERS:MOD" : sensor("persona.model") = values
                Case "SYST:PERS:MAN:DEF" : sensor.Remove("persona.manufacturer")
                Case "SYST:PERS:MOD:DEF" : sensor.Remove("persona.model")
                Case "SYST:BLIN" : Console.WriteLine(devPath & " blinks its LED")
                Case "DIAG:BOOT:COLD", "DIAG:BOOT:WARM"
                    ' The sensor drops off the bus and comes back.
                    If notifyForm IsNot Nothing Then notifyForm.BeginInvoke(New MethodInvoker(Sub() RaiseEvent DeviceAddedOrRemoved()))
            End Select
            If header.StartsWith("SYST:PERS:") AndAlso Not header.EndsWith("?") Then
                File.WriteAllLines(devPath, sensor.Select(Function(kv) kv.Key & "=" & kv.Value))
            End If
            actualcnt = datalen
        End Sub

        Public Sub iread_path(devPath As String, ByRef buf As String, bufsize As Integer, ByRef reason As Integer, ByRef actualcnt As Integer)
            Dim reply As String = Nothing
            replies.TryGetValue(devPath, reply)
            buf = If(reply, "")
            actualcnt = buf.Length
        End Sub

        Private Shared Function ReadSensor(devPath As String) As Dictionary(Of String, String)
            Dim sensor As New Dictionary(Of String, String)
            For Each line As String In File.ReadAllLines(devPath)
                Dim eq As Integer = line.IndexOf("="c)
                If eq > 0 Then sensor(line.Substring(0, eq).Trim()) = line.Substring(eq + 1).Trim()
            Next
            Return sensor
        End Function

    End Class

End Namespace
