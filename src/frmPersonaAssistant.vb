Public Class frmPersonaAssistant

    ''' <summary>
    ''' Each value indexes cmds, so a new command needs its string at the same position in cmds.
    ''' </summary>
    Enum COMMANDS
        GET_DEFAULT_MANUFACTURER_INFO = 0
        GET_DEFAULT_MODEL_INFO
        GET_ALL_PERSONA_INFO
        RESET_PERSONA_MANUFACTURER_INFO_TO_DEFAULT
        RESET_PERSONA_MODEL_INFO_TO_DEFAULT
        SET_PERSONA_MANUFACTURER_INFO
        SET_PERSONA_MODEL_INFO
        COLD_BOOT
        WARM_BOOT
        BLINK
        GET_VERSION_INFO
    End Enum

    Const AllowedChars As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789._*+- "
    Const ForbiddenChars As String = """*/:?\"

    ''' <summary>
    ''' Designer MaxLength is 12 for txtPersModel and 32 for the other custom text fields.
    ''' </summary>
    Const MAX_MODEL_LEN As Integer = 12
    Const MAX_SN_LEN As Integer = 32
    Const MAX_FW_LEN As Integer = 32

    ''' <summary>
    ''' Order must match COMMANDS exactly; entries are looked up by the enum's integer value.
    ''' </summary>
    Private cmds() As String = {"SYST:PERS:MAN:DEF?",
                                "SYST:PERS:MOD:DEF?",
                                "*IDN?",
                                "SYST:PERS:MAN:DEF",
                                "SYST:PERS:MOD:DEF",
                                "SYST:PERS:MAN",
                                "SYST:PERS:MOD",
                                "DIAG:BOOT:COLD",
                                "DIAG:BOOT:WARM",
                                "SYST:BLIN",
                                "SERV:VERS:SYST?"}

    Friend WithEvents ifcSICL As HID_SICL.HID_SICL.HID_SICL
    Friend devCnt As Long = 0
    Private devNotification As IntPtr
    Private Const WM_DEVICECHANGE As Integer = &H219

    Friend devIdx As Integer = 0
    Friend devPath As String = Nothing
    Friend cmd As String

    Private bytesSent As Integer
    Private _versionOk As Boolean = False
    Private _versionString As String = Nothing

    Protected Overrides Sub WndProc(ByRef m As Message)

        Try
            ' Every WM_DEVICECHANGE rebuilds the list before base handling. Anything the refresh
            ' throws is caught here rather than leaving WndProc.
            If m.Msg = WM_DEVICECHANGE Then
                cmdRefreshList.PerformClick()
            End If
            MyBase.WndProc(m)

        Catch ex As System.Exception

        End Try
    End Sub

    Private Sub cmdRefreshList_Click(sender As Object, e As EventArgs) Handles cmdRefreshList.Click

        Dim usbtmcCount As Long
        Dim iName As String = Nothing
        Dim ifSerial As String = Nothing
        Dim ifType As Short

        Dim deviceName As New System.Text.StringBuilder

        ' Clearing the selection runs the handler's else branch, which resets devIdx and devPath
        ' and blanks both panels, so the user must reselect after each refresh.
        cboDeviceList.SelectedIndex = -1
        cboDeviceList.Items.Clear()

        If ifcSICL.irefresh() = True Then

            devCnt = ifcSICL.idevcount

            For usbtmcCount = 1 To devCnt

                If ifcSICL.idevinfo(CInt(usbtmcCount), iName, ifType, ifSerial) = True Then
                    deviceName.Clear()
                    ' Field order here must stay in step with the Split in
                    ' cboDeviceList_SelectedIndexChanged.
                    deviceName.Append(usbtmcCount.ToString)
                    deviceName.Append(", ")

                    If iName.Trim.Length > 0 Then
                        deviceName.Append(iName.TrimEnd())
                    Else
                        deviceName.Append("unknown")
                    End If

                    deviceName.Append(", ")
                    deviceName.Append(ifType.ToString)
                    deviceName.Append(", ")
                    deviceName.Append(ifSerial)
                    cboDeviceList.Items.Add(deviceName.ToString)
                End If
            Next
        End If

    End Sub


    Private Sub frmPersonaAssistant_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ifcSICL.iclose()
    End Sub

    Private Sub frmPersonaAssistant_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PopulateIcon(Me)

        ifcSICL = New HID_SICL.HID_SICL.HID_SICL
        ifcSICL.iinit()

        ifcSICL.RegisterMeForAllNotifications(Me, devNotification)
        devCnt = ifcSICL.idevcount

        cmdRefreshList.PerformClick()
    End Sub

    Private Sub ifcSICL_DeviceAddedOrRemoved() Handles ifcSICL.DeviceAddedOrRemoved
        cmdRefreshList.PerformClick()
    End Sub

    Private Sub ResetSelectedIDAndPath()
        devIdx = -1
        devPath = Nothing
    End Sub

    Private Function IDIsReset() As Boolean
        If DevIdIsReset() And DevPathIsReset() Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function DevIdIsReset() As Boolean
        Return (devIdx = -1)
    End Function

    Private Function DevPathIsReset() As Boolean
        Return (devPath = Nothing)
    End Function

    Private Function IDIsValid() As Boolean
        ' A selection with only one of devIdx and devPath set counts as neither valid nor reset.
        If DevIdIsReset() Or DevPathIsReset() Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub cboDeviceList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDeviceList.SelectedIndexChanged
        If cboDeviceList.Items.Count > 0 AndAlso cboDeviceList.SelectedIndex >= 0 Then
            Dim fields As String() = cboDeviceList.SelectedItem.ToString.Split(",")
            ' Item text is "index, name, type, serial" as built in cmdRefreshList_Click, so field
            ' 0 is the 1-based device number and field 3 is passed to iread_path as the path.
            devIdx = fields(LBound(fields))
            devPath = fields(3).Trim

            CheckVersionInfo()
            ' Defaults are read only after the version check passes. On failure Set and Clear are
            ' disabled and the default fields are left untouched.
            If (_versionOk = True) Then
                UpdateDefaultInfo()
            Else
                MessageBox.Show("Version must be 0.99.158 or greater. To use persona assistant, this sensor's firmware must be upgraded.", "Persona Assistant", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                cmdSetPersona.Enabled = False
                cmdClearPersona.Enabled = False
                Exit Sub
            End If

            cmdSetPersona.Enabled = True
            cmdClearPersona.Enabled = True

        Else
            ResetSelectedIDAndPath()
            ClearDefaultInfo()
            ClearPersonaInfo()
        End If
    End Sub

    Private Sub ClearDefaultInfo()

        txtDefMfg.Text = Nothing
        txtDefModel.Text = Nothing
        txtDefSN.Text = Nothing
        txtDefFW.Text = Nothing
        txtDefVID.Text = Nothing
        txtDefPID.Text = Nothing

    End Sub

    Private Sub ClearPersonaInfo()

        txtPersMfg.Text = Nothing
        txtPersModel.Text = Nothing
        txtPersSN.Text = Nothing
        txtPersFW.Text = Nothing
        txtPersPID.Text = Nothing
        txtPersVID.Text = Nothing

    End Sub

    Private Sub CheckVersionInfo()
        ' Prefilled to the same 65535 length passed as bufSize to iread_path.
        Dim dataRead As String = StrDup(65535, " "c)
        Dim bufSize As Integer = 65535
        Dim retSize As Integer = 0
        Dim bytesRead As Integer = 0

        ' Assigning Nothing to an Integer gives 0, so any part that is missing or not numeric
        ' counts as 0 in the comparison below.
        Dim major As Integer = Nothing
        Dim minor As Integer = Nothing
        Dim build As Integer = Nothing

        If IDIsValid() = True Then
            ' Cleared only when a device is selected; otherwise the previous result is left in
            ' place.
            _versionOk = False
            ifcSICL.iwrite(devIdx, cmds(COMMANDS.GET_VERSION_INFO), cmds(COMMANDS.GET_VERSION_INFO).Length, 0, bytesSent)
            ifcSICL.iread_path(devPath, dataRead, bufSize, retSize, bytesRead)
            ' NUL padding is stripped first, then whitespace, including the spaces the buffer was
            ' prefilled with.
            _versionString = dataRead.Trim(Chr(0)).Trim

            If _versionString.Length > 0 Then

                Dim verTemp() As String = _versionString.Split(".")
                If verTemp.Length = 3 Then
                    If IsNumeric(verTemp(0)) Then
                        major = verTemp(0)
                    End If

                    If IsNumeric(verTemp(1)) Then
                        minor = verTemp(1)
                    End If

                    ' Only the digits before the first '_' count as the build number.
                    Dim buildTemp As String() = verTemp(2).Split("_")
                    If (buildTemp.Length > 0) Then
                        If IsNumeric(buildTemp(0)) Then
                            build = buildTemp(0)
                        End If
                    End If

                    ' Accepted when major > 0, or 0.x with minor > 99, or 0.99 with build >= 158.
                    ' "0.99.158_x" passes, "0.99.157" fails, "1.0.0" passes.
                    If major > 0 Then
                        _versionOk = True

                    ElseIf major = 0 Then
                        If minor > 99 Then
                            _versionOk = True
                        ElseIf minor = 99 Then

                            If build >= 158 Then
                                _versionOk = True
                            End If

                        End If

                    End If
                End If
            End If

        End If
    End Sub

    Private Sub UpdateDefaultInfo()

        Dim dataRead As String = StrDup(65535, " "c)
        Dim bufSize As Integer = 65535
        Dim retSize As Integer = 0
        Dim bytesRead As Integer = 0

        If IDIsValid() = True Then
            ifcSICL.iwrite(devIdx, cmds(COMMANDS.GET_DEFAULT_MANUFACTURER_INFO), cmds(COMMANDS.GET_DEFAULT_MANUFACTURER_INFO).Length, 0, bytesSent)
            ifcSICL.iread_path(devPath, dataRead, bufSize, retSize, bytesRead)
            txtDefMfg.Text = dataRead.Trim()

            ifcSICL.iwrite(devIdx, cmds(COMMANDS.GET_DEFAULT_MODEL_INFO), cmds(COMMANDS.GET_DEFAULT_MODEL_INFO).Length, 0, bytesSent)
            ifcSICL.iread_path(devPath, dataRead, bufSize, retSize, bytesRead)
            Dim strings() As String = dataRead.Trim.Split(",")

            ' A three-field reply means the firmware lacks VID and PID. Indices 3 and 4 below
            ' require five fields.
            If (strings.Length = 3) Then
                If MessageBox.Show("Sensor firmware upgrade required, click OK to exit program now.", "Firmware outdated.", MessageBoxButtons.OK, MessageBoxIcon.Error) = DialogResult.OK Then
                    Application.Exit()
                    Exit Sub
                End If
            End If

            txtDefModel.Text = strings(0)
            txtDefSN.Text = strings(1)
            txtDefFW.Text = strings(2)
            txtDefVID.Text = strings(3)
            txtDefPID.Text = strings(4)

            ' Custom fields start from the factory values so Set begins from the current identity.
            txtPersMfg.Text = txtDefMfg.Text
            txtPersModel.Text = strings(0)
            txtPersSN.Text = strings(1)
            txtPersFW.Text = strings(2)
            txtPersVID.Text = strings(3)
            ' The proposed custom PID is the factory PID plus one, e.g. 100 becomes 101.
            txtPersPID.Text = CStr(Int32.Parse(strings(4)) + 1)
        End If
    End Sub

    Private Sub UpdatePersonaInfo()

        Dim dataRead As String = StrDup(65535, " "c)
        Dim bufSize As Integer = 65535
        Dim retSize As Integer = 0
        Dim bytesRead As Integer = 0

        If IDIsValid() = True Then
            ifcSICL.iwrite(devIdx, cmds(COMMANDS.GET_ALL_PERSONA_INFO), cmds(COMMANDS.GET_ALL_PERSONA_INFO).Length, 0, bytesSent)
            ifcSICL.iread_path(devPath, dataRead, bufSize, retSize, bytesRead)

            Dim strings() As String = dataRead.Trim.Split(",")

            txtPersMfg.Text = strings(0)
            txtPersModel.Text = strings(1)
            txtPersSN.Text = strings(2)
            txtPersFW.Text = strings(3)

        End If
    End Sub

    Private Function AllCharactersAreValid(s As String) As Boolean
        If String.IsNullOrWhiteSpace(s) Then
            Return False
        ElseIf s.StartsWith(" ") Or s.EndsWith(" ") Then
            Return False
        Else
            'Check to make sure is alphanumeric: (character set is somewhat arbitrary)
            For Each c As Char In s
                If AllowedChars.Contains(c) = False Then
                    Return False
                End If
                ' '*' appears in both AllowedChars and ForbiddenChars, and this check wins, so '*'
                ' is always rejected.
                If ForbiddenChars.Contains(c) = True Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function

    Private Function AllPersonaStringsAreValid() As Boolean

        If (AllCharactersAreValid(txtPersMfg.Text) = False) Or
            (AllCharactersAreValid(txtPersModel.Text) = False) Or
            (AllCharactersAreValid(txtPersSN.Text) = False) Or
            (AllCharactersAreValid(txtPersFW.Text) = False) Then
            MessageBox.Show("Please check your inputs from above, they either start/end with space or it contains inavlid characters listed.", "Input Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        ElseIf VIDAndPIDAreValid() = False Then
            Return False
        Else
            Return True
        End If

    End Function

    Private Function VIDAndPIDAreValid() As Boolean
        Dim _vid As Integer = 0
        Dim _pid As Integer = 0

        ' Decimal only, so a hex entry such as 0x1A fails to parse. A negative value parses and is
        ' then caught by the range check.
        If Not Integer.TryParse(txtPersVID.Text, _vid) Or Not Integer.TryParse(txtPersPID.Text, _pid) Then
            MessageBox.Show("Please ensure custom VID and PID are in numbers, Range:(0 - 65535)", "Input Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        ElseIf ((_vid >= 0 And _vid <= 65535) = False) Or ((_pid >= 0 And _pid <= 65535) = False) Then
            MessageBox.Show("Please ensure custom VID and PID are in range of 0 to 65535.", "Input Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        ElseIf (_vid = 6669 And _pid = 5592) Or
               (_vid = 6669 And _pid = 24560) Then
            MessageBox.Show("Please ensure custom VID is not 6669 and PID is not 5592 or 24560.", "Input Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            Return True
        End If

    End Function

    Private Sub SetPersonaMfgInfo()
        Dim cmd As String = cmds(COMMANDS.SET_PERSONA_MANUFACTURER_INFO) + " " + """" + txtPersMfg.Text + """"

        ifcSICL.iwrite(devIdx, cmd, cmd.Length, 0, bytesSent)

    End Sub

    Private Sub SetPersonaModelInfo()
        ' Strings are quoted and VID/PID sent bare, e.g. with model M1, SN S1, FW 1.0, VID 1234,
        ' PID 101 the text after the command is "M1","S1","1.0",1234,101. A '"' in a field would
        ' break the quoting, which validation prevents.
        Dim cmd As String = cmds(COMMANDS.SET_PERSONA_MODEL_INFO) + " """ + txtPersModel.Text + """,""" + txtPersSN.Text + """,""" + txtPersFW.Text + """," + txtPersVID.Text + "," + txtPersPID.Text

        ifcSICL.iwrite(devIdx, cmd, cmd.Length, 0, bytesSent)

    End Sub

    Private Sub RebootSelectedSensor()

        'use SICL to reboot, this way name of sensor reflects it was changed
        ifcSICL.iwrite(devIdx, cmds(COMMANDS.COLD_BOOT), cmds(COMMANDS.COLD_BOOT).Length, 0, bytesSent)
        ' The cold-boot write goes out before the interface is closed and reinitialised.
        ifcSICL.iclose()
        ifcSICL.iinit()

    End Sub

    Private Sub cmdSetPersona_Click(sender As Object, e As EventArgs) Handles cmdSetPersona.Click
        If (IDIsValid() = True) Then

            If (AllPersonaStringsAreValid() = True) Then
                If MessageBox.Show("WARNING: Setting the persona of the currently selected sensor will prevent operation with PMA-12 and this application until reset under USBTMC. ", "Persona Assistant", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.OK Then
                    ' Manufacturer and model are both written before the cold boot, so the sensor
                    ' restarts with the complete persona.
                    SetPersonaMfgInfo()
                    SetPersonaModelInfo()
                    RebootSelectedSensor()
                End If
            End If

        End If
    End Sub

    Private Sub cmdClearPersona_Click(sender As Object, e As EventArgs) Handles cmdClearPersona.Click

        If IDIsValid() = True Then

            If MessageBox.Show("The persona of the currently selected sensor will be reset to factory values", "Persona Assistant", MessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.OK Then
                ' Both resets are sent before the reboot, in the same order as a Set.
                ifcSICL.iwrite(devIdx, cmds(COMMANDS.RESET_PERSONA_MANUFACTURER_INFO_TO_DEFAULT), cmds(COMMANDS.RESET_PERSONA_MANUFACTURER_INFO_TO_DEFAULT).Length, 0, bytesSent)
                ifcSICL.iwrite(devIdx, cmds(COMMANDS.RESET_PERSONA_MODEL_INFO_TO_DEFAULT), cmds(COMMANDS.RESET_PERSONA_MODEL_INFO_TO_DEFAULT).Length, 0, bytesSent)

                RebootSelectedSensor()
            End If
        End If

    End Sub

    Private Sub cmdID_Click(sender As Object, e As EventArgs) Handles cmdID.Click

        If IDIsValid() = True Then
            ifcSICL.iwrite(devIdx, cmds(COMMANDS.BLINK), cmds(COMMANDS.BLINK).Length, 0, bytesSent)
            ' Three blink commands, 250 ms apart, on the UI thread.
            System.Threading.Thread.Sleep(250)
            ifcSICL.iwrite(devIdx, cmds(COMMANDS.BLINK), cmds(COMMANDS.BLINK).Length, 0, bytesSent)
            System.Threading.Thread.Sleep(250)
            ifcSICL.iwrite(devIdx, cmds(COMMANDS.BLINK), cmds(COMMANDS.BLINK).Length, 0, bytesSent)
        End If

    End Sub

    Private Sub cmdPersonaInfo_Click(sender As Object, e As EventArgs) Handles cmdPersonaInfo.Click
        Process.Start("PersonaAssistant.pdf")
    End Sub

End Class
