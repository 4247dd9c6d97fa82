''' <summary>
''' Runs an interactive calibration session for the temperature, RH, CO2 and TVOC channels of a
''' connected sensor by editing the shared DevStats._DevStats values and sending them with
''' SetCalibrationValues. On load it sends the command wrapped by GetCalibrationValues, stores
''' DevStats._DevStats in DevStatsSave, then sends the reset command. One-point modes start from
''' that snapshot, and Cancel compares against it and restores it. Each channel follows the same
''' order: pick a mode radio button (restore, one point or two point), enter reference and measured
''' values, then press its Set button, which computes the slope and offset (slope scaled so 1024
''' means 1.0) and sends them. A failed sensor check or calculation leaves that channel's point
''' inputs hidden and its radios cleared, and a timer closes the form when the USB device
''' disappears.
''' </summary>
Public Class FormCalibration

    ''' <summary>
    ''' Snapshot of DevStats._DevStats taken in Load. The one-point modes restore its slope and
    ''' offset, and Cancel compares the live values with it and writes it back.
    ''' </summary>
    Private DevStatsSave As DevStats.DevStatsStruct

    ''' <summary>
    ''' Sends DCMD_PWRCAL_GET to UCID_EXT through FormUploadFirmware.SendCommandWait and returns
    ''' that call's result. The form calls it after changing DevStats._DevStats, and the Set
    ''' handlers treat False as a reason to skip their success message.
    ''' </summary>
    Private Function SetCalibrationValues() As Boolean

        SetCalibrationValues = FormUploadFirmware.SendCommandWait(NetUsb.MESSAGES.DCMD_PWRCAL_GET, NetUsb.NET_NODES.UCID_EXT, 10, 500)
    End Function
    ''' <summary>
    ''' Sensor presence check that runs before the calibration edits. It sends
    ''' ACMD_COM_SERVICE_DISABLE, and if that fails it shows the "Connect a Sensor" warning and
    ''' returns False so the caller can back out.
    ''' </summary>
    Private Function GetCalibrationValues() As Boolean
        If FormUploadFirmware.SendCommandWait(NetUsb.MESSAGES.ACMD_COM_SERVICE_DISABLE, NetUsb.NET_NODES.UCID_EXT, 10, 500) = False Then
            MsgBox("Connect a Sensor", vbOKOnly + vbExclamation, "Sensor Not Detected")
            GetCalibrationValues = False
        Else
            GetCalibrationValues = True
        End If
    End Function
    ''' <summary>
    ''' Sends ACMD_COM_RESET and returns the result. Only Load uses it, and only after the snapshot
    ''' has been taken.
    ''' </summary>
    Private Function GetDeviceValues() As Boolean
        GetDeviceValues = FormUploadFirmware.SendCommandWait(NetUsb.MESSAGES.ACMD_COM_RESET, NetUsb.NET_NODES.UCID_EXT, 10, 500)
    End Function


    ''' <summary>
    ''' Order matters here. The sensor check must pass before DevStatsSave is taken, and the form
    ''' closes at the first failed send so no half-started session stays open. The channel groups
    ''' start hidden and appear only through their check boxes.
    ''' </summary>
    Private Sub FormCalibration_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Me.CenterToScreen()
        GroupBoxTemp.Visible = False
        GroupBoxRH.Visible = False
        GroupBoxCO2.Visible = False
        GroupBoxTvoc.Visible = False

        If GetCalibrationValues() = False Then
            Me.Close()
            Exit Sub
        End If
        DevStatsSave = DevStats._DevStats

        If GetDeviceValues() = False Then
            Me.Close()
            Exit Sub
        End If

        CheckBoxTemp.Visible = True
        CheckBoxRH.Visible = True

        ' The CO2 and TVOC check boxes depend on DevValue._DevValue.DevType. Values 512 to 767 add
        ' CO2 only, 768 to 1023 add both, and any other value leaves just temperature and RH. For
        ' example, 600 shows CO2 but not TVOC.
        If (DevValue._DevValue.DevType >= 512 And DevValue._DevValue.DevType < 768) Then
            CheckBoxCO2.Visible = True
        ElseIf (DevValue._DevValue.DevType >= 768 And DevValue._DevValue.DevType < 1024) Then
            CheckBoxCO2.Visible = True
            CheckBoxTVOC.Visible = True
        End If
        ' Restores the unit choice that FormClosing stores in My.Settings.CalTempDegC.
        If My.Settings.CalTempDegC = True Then
            RadioButtonC.Checked = True
        Else
            RadioButtonF.Checked = True
        End If


    End Sub

    Private Sub ButtonExit_Click(sender As Object, e As EventArgs) Handles ButtonExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Works out whether the session changed anything by comparing the listed slope, offset and
    ''' calibration fields of DevStats._DevStats with DevStatsSave. Fields not in this list play no
    ''' part in the decision.
    ''' </summary>
    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        Dim answer As DialogResult
        Dim calValuesChanged As Boolean

        If (DevStatsSave.TmpSlope = DevStats._DevStats.TmpSlope And DevStatsSave.TmpOffset = DevStats._DevStats.TmpOffset And
        DevStatsSave.RhSlope = DevStats._DevStats.RhSlope And DevStatsSave.RhOffset = DevStats._DevStats.RhOffset And
        DevStatsSave.Co2Slope = DevStats._DevStats.Co2Slope And DevStatsSave.Co2Offset = DevStats._DevStats.Co2Offset And
        DevStatsSave.VocOffset = DevStats._DevStats.VocOffset And
        DevStatsSave.Co2CalZero = DevStats._DevStats.Co2CalZero And DevStatsSave.Co2CalSpan = DevStats._DevStats.Co2CalSpan And DevStatsSave.Co2CalTmp = DevStats._DevStats.Co2CalTmp And
        DevStatsSave.VocCalZeroV = DevStats._DevStats.VocCalZeroV And DevStatsSave.VocCalSpanV = DevStats._DevStats.VocCalSpanV And DevStatsSave.VocCalSpanPpb = DevStats._DevStats.VocCalSpanPpb And
        DevStatsSave.Co2FacCalZero = DevStats._DevStats.Co2FacCalZero And DevStatsSave.Co2FacCalSpan = DevStats._DevStats.Co2FacCalSpan And DevStatsSave.Co2FacCalTmp = DevStats._DevStats.Co2FacCalTmp And
        DevStatsSave.VocFacCalZeroV = DevStats._DevStats.VocFacCalZeroV And DevStatsSave.VocFacCalSpanV = DevStats._DevStats.VocFacCalSpanV And DevStatsSave.VocFacCalSpanPpb = DevStats._DevStats.VocFacCalSpanPpb) Then
            calValuesChanged = False
        Else
            calValuesChanged = True
        End If


        If calValuesChanged Then
            ' The dialog defaults to Yes. On Yes the whole snapshot overwrites DevStats._DevStats
            ' and is sent before the form closes. On No the form stays open with the edits still
            ' in place.
            answer = MessageBox.Show("Restore All Calibration Values and Exit?" & vbCrLf & vbCrLf & "All sensor calibration values will be restored to the" & vbCrLf & "values they had before this session was started.", "Cancel Calibration", MessageBoxButtons.YesNo, MessageBoxIcon.None, MessageBoxDefaultButton.Button1)
            If answer = Windows.Forms.DialogResult.Yes Then
                DevStats._DevStats = DevStatsSave
                SetCalibrationValues()
                Me.Close()
            End If
        Else
            ' When nothing changed the message is informational only, and the form closes however
            ' the message is dismissed.
            answer = MessageBox.Show("Nothing has changed, Press Ok To Exit", "Cancel Calibration")
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Persists the unit choice for the next Load and stops the USB timer so it cannot fire against
    ''' a closing form.
    ''' </summary>
    Private Sub FormCalibration_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        My.Settings.CalTempDegC = RadioButtonC.Checked
        TimerCheckUSBConnect.Enabled = False
    End Sub


    ''' <summary>
    ''' Only temperature also toggles a units group, because temperature entries are the only ones
    ''' converted from Fahrenheit.
    ''' </summary>
    Private Sub CheckBoxTemp_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxTemp.CheckedChanged
        GroupBoxTemp.Visible = CheckBoxTemp.Checked
        GroupBoxTempUnits.Visible = CheckBoxTemp.Checked
    End Sub

    Private Sub CheckBoxRH_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxRH.CheckedChanged
        GroupBoxRH.Visible = CheckBoxRH.Checked
    End Sub

    Private Sub CheckBoxCO2_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxCO2.CheckedChanged
        GroupBoxCO2.Visible = CheckBoxCO2.Checked
    End Sub

    Private Sub CheckBoxTVOC_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxTVOC.CheckedChanged
        GroupBoxTvoc.Visible = CheckBoxTVOC.Checked
    End Sub

    ''' <summary>
    ''' Returns the channel to its mode-less state: point inputs and Set button hidden and all mode
    ''' radios cleared. Clearing the radios means picking any mode again raises CheckedChanged
    ''' again.
    ''' </summary>
    Private Sub HideTempPoints()
        GroupBoxTempP1.Visible = False
        GroupBoxTempP2.Visible = False
        ButtonSetTempCal.Visible = False
        RadioButtonTemp1Point.Checked = False
        RadioButtonTemp2Point.Checked = False
        RadioButtonTempRestore.Checked = False
    End Sub
    Private Sub HideRHPoints()
        GroupBoxRHP1.Visible = False
        GroupBoxRHP2.Visible = False
        ButtonSetRHCal.Visible = False
        RadioButtonRH1Point.Checked = False
        RadioButtonRH2Point.Checked = False
        RadioButtonRHRestore.Checked = False
    End Sub
    Private Sub HideCO2Points()
        GroupBoxCO2P1.Visible = False
        GroupBoxCO2P2.Visible = False
        ButtonSetCO2Cal.Visible = False
        RadioButtonCO21Point.Checked = False
        RadioButtonCO22Point.Checked = False
        RadioButtonCO2Restore.Checked = False
    End Sub
    ''' <summary>
    ''' TVOC has a single point group, so only P1 is hidden here.
    ''' </summary>
    Private Sub HideTvocPoints()
        GroupBoxTvocP1.Visible = False
        ButtonSetTvocCal.Visible = False
        RadioButtonTvoc1Point.Checked = False
        RadioButtonTvoc2Point.Checked = False
        RadioButtonTvocRestore.Checked = False
    End Sub


    ''' <summary>
    ''' Restore only reveals the Set button. The values change in ButtonSetTempCal_Click.
    ''' </summary>
    Private Sub RadioButtonTempRestore_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonTempRestore.CheckedChanged
        If RadioButtonTempRestore.Checked = True Then
            GroupBoxTempP1.Visible = False
            GroupBoxTempP2.Visible = False
            ButtonSetTempCal.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' CheckedChanged also fires when a radio is cleared, and only the checked transition acts.
    ''' One-point mode puts slope and offset back to the session-start values and sends them, so the
    ''' Set click adds its correction to those values rather than to an earlier adjustment from this
    ''' session.
    ''' </summary>
    Private Sub RadioButtonTemp1Point_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonTemp1Point.CheckedChanged
        If RadioButtonTemp1Point.Checked = True Then
            GroupBoxTempP1.Visible = True
            GroupBoxTempP2.Visible = False
            ButtonSetTempCal.Visible = True
            If GetCalibrationValues() = False Then
                HideTempPoints()
                Exit Sub
            End If
            DevStats._DevStats.TmpSlope = DevStatsSave.TmpSlope
            DevStats._DevStats.TmpOffset = DevStatsSave.TmpOffset
            SetCalibrationValues()
        End If

    End Sub

    Private Sub RadioButtonTemp2Point_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonTemp2Point.CheckedChanged
        Dim answer As DialogResult
        If (RadioButtonTemp2Point.Checked = True) Then
            ' The default button is No, so pressing Enter backs out. Yes resets temperature to
            ' identity (offset 0, slope 1024) and sends it before showing both point groups, and
            ' any failure returns the channel to the mode-less state.
            answer = MessageBox.Show("Starting a two point calibration will Erase existing calibration points" & vbCrLf & vbCrLf & "Click Yes To Continue, No To Cancel", "Temperature Calibration", MessageBoxButtons.YesNo, MessageBoxIcon.None, MessageBoxDefaultButton.Button2)
            If Windows.Forms.DialogResult.Yes = answer Then
                If GetCalibrationValues() = False Then
                    HideTempPoints()
                    Exit Sub
                End If
                ' The two-point Set replaces both values outright, so nothing of the earlier
                ' temperature calibration carries into the result.
                DevStats._DevStats.TmpOffset = 0
                DevStats._DevStats.TmpSlope = 1024

                If SetCalibrationValues() = False Then
                    HideTempPoints()
                    Exit Sub
                End If
                GroupBoxTempP1.Visible = True
                GroupBoxTempP2.Visible = True
                ButtonSetTempCal.Visible = True
            Else
                HideTempPoints()
            End If

        End If
    End Sub

    Private Sub RadioButtonRHRestore_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonRHRestore.CheckedChanged
        If RadioButtonRHRestore.Checked = True Then
            GroupBoxRHP1.Visible = False
            GroupBoxRHP2.Visible = False
            ButtonSetRHCal.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the temperature one-point mode, applied to RhSlope and RhOffset.
    ''' </summary>
    Private Sub RadioButtonRH1Point_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonRH1Point.CheckedChanged
        If RadioButtonRH1Point.Checked = True Then
            GroupBoxRHP1.Visible = True
            GroupBoxRHP2.Visible = False
            ButtonSetRHCal.Visible = True
            If GetCalibrationValues() = False Then
                HideRHPoints()
                Exit Sub
            End If
            DevStats._DevStats.RhSlope = DevStatsSave.RhSlope
            DevStats._DevStats.RhOffset = DevStatsSave.RhOffset
            SetCalibrationValues()

        End If
    End Sub

    ''' <summary>
    ''' Same confirm-then-identity sequence as the temperature two-point mode, applied to RH.
    ''' </summary>
    Private Sub RadioButtonRH2Point_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonRH2Point.CheckedChanged
        Dim answer As DialogResult
        If (RadioButtonRH2Point.Checked = True) Then
            answer = MessageBox.Show("Starting a two point calibration will Erase existing calibration points" & vbCrLf & vbCrLf & "Click Yes To Continue, No To Cancel", "RH Calibration", MessageBoxButtons.YesNo, MessageBoxIcon.None, MessageBoxDefaultButton.Button2)
            If Windows.Forms.DialogResult.Yes = answer Then
                If GetCalibrationValues() = False Then
                    HideRHPoints()
                    Exit Sub
                End If
                DevStats._DevStats.RhOffset = 0
                DevStats._DevStats.RhSlope = 1024

                If SetCalibrationValues() = False Then
                    HideRHPoints()
                    Exit Sub
                End If
                GroupBoxRHP1.Visible = True
                GroupBoxRHP2.Visible = True
                ButtonSetRHCal.Visible = True
            Else
                HideRHPoints()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Restore only reveals the Set button. The factory copy happens in ButtonSetCO2Cal_Click.
    ''' </summary>
    Private Sub RadioButtonCO2Resetore_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonCO2Restore.CheckedChanged
        If RadioButtonCO2Restore.Checked = True Then
            GroupBoxCO2P1.Visible = False
            GroupBoxCO2P2.Visible = False
            ButtonSetCO2Cal.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Reloads the session-start CO2 slope and offset so the one-point correction is added to them.
    ''' </summary>
    Private Sub RadioButtonCO21Point_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonCO21Point.CheckedChanged

        If RadioButtonCO21Point.Checked = True Then
            GroupBoxCO2P1.Visible = True
            GroupBoxCO2P2.Visible = False
            ButtonSetCO2Cal.Visible = True
            If GetCalibrationValues() = False Then
                HideCO2Points()
                Exit Sub
            End If
            DevStats._DevStats.Co2Slope = DevStatsSave.Co2Slope
            DevStats._DevStats.Co2Offset = DevStatsSave.Co2Offset
            SetCalibrationValues()

        End If
    End Sub

    Private Sub RadioButtonCO22Point_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonCO22Point.CheckedChanged
        Dim answer As DialogResult
        If (RadioButtonCO22Point.Checked = True) Then
            ' DevType 768 skips the confirmation and goes straight to the reset. Other types must
            ' answer Yes, and the default is No.
            If (DevStats._DevStats.DevType = 768) Then
                answer = Windows.Forms.DialogResult.Yes
            Else
                answer = MessageBox.Show("Starting a two point calibration will Erase existing calibration points" & vbCrLf & vbCrLf & "Click Yes To Continue, No To Cancel", "CO2 Calibration", MessageBoxButtons.YesNo, MessageBoxIcon.None, MessageBoxDefaultButton.Button2)
            End If

            If Windows.Forms.DialogResult.Yes = answer Then
                If GetCalibrationValues() = False Then
                    HideCO2Points()
                    Exit Sub
                End If
                DevStats._DevStats.Co2Offset = 0
                DevStats._DevStats.Co2Slope = 1024

                If SetCalibrationValues() = False Then
                    HideCO2Points()
                    Exit Sub
                End If

                ' This branch reads DevStats._DevStats.DevType after the identity values are sent.
                ' Types 512 and 513 take both points on this form. Type 768 hands calibration to
                ' FormNDIR_CO2_Cal modally and then clears the mode. Any other value gets no point
                ' step here.
                If (DevStats._DevStats.DevType = 512 Or DevStats._DevStats.DevType = 513) Then
                    GroupBoxCO2P1.Visible = True
                    GroupBoxCO2P2.Visible = True
                    ButtonSetCO2Cal.Visible = True

                ElseIf (DevStats._DevStats.DevType = 768) Then
                    Dim f As New FormNDIR_CO2_Cal
                    f.ShowDialog()
                    HideCO2Points()
                End If
            Else
                HideCO2Points()
            End If
        End If
    End Sub

    Private Sub RadioButtonTvocRestore_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonTvocRestore.CheckedChanged
        If RadioButtonTvocRestore.Checked = True Then
            GroupBoxTvocP1.Visible = False
            ButtonSetTvocCal.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Only VocOffset is restored because TVOC has no slope field here.
    ''' </summary>
    Private Sub RadioButtonTvoc1Point_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonTvoc1Point.CheckedChanged
        If RadioButtonTvoc1Point.Checked = True Then
            GroupBoxTvocP1.Visible = True
            ButtonSetTvocCal.Visible = True
            If GetCalibrationValues() = False Then
                HideTvocPoints()
                Exit Sub
            End If
            DevStats._DevStats.VocOffset = DevStatsSave.VocOffset
            SetCalibrationValues()
        End If
    End Sub

    ''' <summary>
    ''' Confirmation is skipped for DevType 768. After VocOffset is cleared and sent, only type 768
    ''' continues, in FormPID_VOC_Cal, and any other type gets no further step here.
    ''' </summary>
    Private Sub RadioButtonVOC2Point_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonTvoc2Point.CheckedChanged
        Dim answer As DialogResult
        If (RadioButtonTvoc2Point.Checked = True) Then
            If (DevStats._DevStats.DevType = 768) Then
                answer = Windows.Forms.DialogResult.Yes
            Else
                answer = MessageBox.Show("Starting a two point calibration will Erase existing calibration points" & vbCrLf & vbCrLf & "Click Yes To Continue, No To Cancel", "TVOC Calibration", MessageBoxButtons.YesNo, MessageBoxIcon.None, MessageBoxDefaultButton.Button2)
            End If

            If Windows.Forms.DialogResult.Yes = answer Then
                If GetCalibrationValues() = False Then
                    HideTvocPoints()
                    Exit Sub
                End If
                DevStats._DevStats.VocOffset = 0
                If SetCalibrationValues() = False Then
                    HideTvocPoints()
                    Exit Sub
                End If

                If (DevStats._DevStats.DevType = 768) Then
                    Dim f As New FormPID_VOC_Cal
                    f.ShowDialog()
                    HideTvocPoints()
                End If
            Else
                HideTvocPoints()
            End If
        End If
    End Sub

    ''' <summary>
    ''' All four inputs are read even in restore or one-point mode, and the unused ones are ignored.
    ''' The values go into late-bound Object variables that hold Decimal, so the arithmetic below is
    ''' done in Decimal and errors surface as exceptions caught per branch.
    ''' </summary>
    Private Sub ButtonSetTempCal_Click(sender As Object, e As EventArgs) Handles ButtonSetTempCal.Click
        Dim ansR1, ansR2, ansM1, ansM2 As Object
        Dim slope, offset As Object
        Dim temp As Object

        If GetCalibrationValues() = False Then
            HideTempPoints()
            Exit Sub
        End If

        ansR1 = NumericUpDownTempRef1.Value
        ansM1 = NumericUpDownTempMeas1.Value
        ansR2 = NumericUpDownTempRef2.Value
        ansM2 = NumericUpDownTempMeas2.Value
        ' Converts every entry to Celsius before any branch runs. For example, 68 °F becomes (68 −
        ' 32) × 5 / 9 = 20 °C.
        If RadioButtonF.Checked = True Then
            ansR1 = ((ansR1 - 32) * 5) / 9
            ansM1 = ((ansM1 - 32) * 5) / 9
            ansR2 = ((ansR2 - 32) * 5) / 9
            ansM2 = ((ansM2 - 32) * 5) / 9

        End If


        If RadioButtonTempRestore.Checked = True Then
            'Remove all calibration
            DevStats._DevStats.TmpOffset = 0
            DevStats._DevStats.TmpSlope = 1024

        ElseIf RadioButtonTemp1Point.Checked = True Then

            Try
                ' Adds the reference-minus-measured difference, in hundredths of a degree, to the
                ' offset restored by RadioButtonTemp1Point, and leaves the slope alone. For
                ' example, reference 21.5 and measured 21.0 add 50. An exception here, such as one
                ' raised when storing the sum, ends the handler without sending.
                DevStats._DevStats.TmpOffset += ((ansR1 - ansM1) * 100)
            Catch ex As Exception
                HideTempPoints()
                MsgBox("Values are too large Or too small, try again")
                Exit Sub
            End Try

        Else
            'Get Slope and Offset from reference points

            If ansR1 > ansR2 Then
                ' Orders the pairs so reference 1 is the lower one. The measured values are
                ' swapped along with them so each pair stays matched.
                temp = ansR1
                ansR1 = ansR2
                ansR2 = temp
                temp = ansM1
                ansM1 = ansM2
                ansM2 = temp
            End If
            ' Rejects reference spans below 0.1. Equal measured values would instead make the
            ' divisor zero and land in the Catch below.
            If ((ansR2 - ansR1) < 0.1) Then
                HideTempPoints()
                MsgBox("Reference Points Are nearly equal, try again")
                Exit Sub
            End If

            Try
                ' Fits a straight line through the (measured, reference) points. For example, (21,
                ' 20) and (32, 30) give slope 10 / 11 ≈ 0.909 and offset 20 − 0.909 × 21 ≈ 0.909.
                ' These are stored as TmpOffset ≈ 90.9 (×100) and TmpSlope ≈ 930.9 (×1024), before
                ' any conversion the field types apply.
                slope = (ansR2 - ansR1) / (ansM2 - ansM1)
                offset = (ansR1 - (slope * ansM1))

                DevStats._DevStats.TmpOffset = offset * 100
                DevStats._DevStats.TmpSlope = slope * 1024

            Catch ex As Exception
                MsgBox("Values are too large Or too small, try again")
                HideTempPoints()
                Exit Sub
            End Try

        End If
        ' Hides the inputs and clears the mode before sending, so the user must choose a mode
        ' again even after success. Only a successful send shows the confirmation.
        HideTempPoints()

        If SetCalibrationValues() = False Then
            Exit Sub
        End If

        MsgBox("Temperature Calibration Set")


    End Sub

    ''' <summary>
    ''' Same steps and scaling as temperature, without unit conversion: the offset is in hundredths
    ''' and the slope is multiplied by 1024.
    ''' </summary>
    Private Sub ButtonSetRHCal_Click(sender As Object, e As EventArgs) Handles ButtonSetRHCal.Click
        Dim ansR1, ansR2, ansM1, ansM2 As Object
        Dim slope, offset As Object
        Dim temp As Object


        If GetCalibrationValues() = False Then
            HideRHPoints()
            Exit Sub
        End If

        ansR1 = NumericUpDownRHRef1.Value
        ansM1 = NumericUpDownRHMeas1.Value
        ansR2 = NumericUpDownRHRef2.Value
        ansM2 = NumericUpDownRHMeas2.Value

        If RadioButtonRHRestore.Checked = True Then
            'Remove all calibration
            DevStats._DevStats.RhOffset = 0
            DevStats._DevStats.RhSlope = 1024

        ElseIf RadioButtonRH1Point.Checked = True Then

            Try
                ' For example, reference 50 and measured 47.5 add 250 to the session-start
                ' RhOffset.
                DevStats._DevStats.RhOffset += ((ansR1 - ansM1) * 100)
            Catch ex As Exception
                HideRHPoints()
                MsgBox("Values are too large Or too small, try again")
                Exit Sub
            End Try

        Else
            'Get Slope and Offset from reference points


            If ansR1 > ansR2 Then
                temp = ansR1
                ansR1 = ansR2
                ansR2 = temp
                temp = ansM1
                ansM1 = ansM2
                ansM2 = temp


            End If
            If ((ansR2 - ansR1) < 0.1) Then
                HideRHPoints()
                MsgBox("Reference Points Are nearly equal, try again")
                Exit Sub
            End If

            Try
                slope = (ansR2 - ansR1) / (ansM2 - ansM1)
                offset = (ansR1 - (slope * ansM1))

                DevStats._DevStats.RhOffset = offset * 100
                DevStats._DevStats.RhSlope = slope * 1024
            Catch ex As Exception
                HideRHPoints()
                MsgBox("Values are too large Or too small, try again")
                Exit Sub
            End Try
        End If
        HideRHPoints()

        If SetCalibrationValues() = False Then
            Exit Sub
        End If

        MsgBox("RH Calibration Set")
    End Sub

    ''' <summary>
    ''' The mode is captured before HideCO2Points runs, because that call unchecks the radios and
    ''' the chosen mode would otherwise be lost. The inputs are hidden before any check, so every
    ''' exit below leaves the mode cleared.
    ''' </summary>
    Private Sub ButtonSetCO2Cal_Click(sender As Object, e As EventArgs) Handles ButtonSetCO2Cal.Click
        Dim answer, ansR1, ansR2, ansM1, ansM2 As Object
        Dim slope, offset As Object
        Dim temp As Object


        Dim co2CalRestore As Boolean
        Dim co2Cal1Point As Boolean

        co2CalRestore = RadioButtonCO2Restore.Checked
        co2Cal1Point = RadioButtonCO21Point.Checked

        HideCO2Points()
        If GetCalibrationValues() = False Then
            Exit Sub
        End If

        ansR1 = NumericUpDownCO2Ref1.Value
        ansM1 = NumericUpDownCO2Meas1.Value
        ansR2 = NumericUpDownCO2Ref2.Value
        ansM2 = NumericUpDownCO2Meas2.Value


        If co2CalRestore Then
            'Restore factory calibration
            DevStats._DevStats.Co2Offset = 0
            DevStats._DevStats.Co2Slope = 1024
            ' For DevType 768 the factory zero, span and temperature values are copied into the
            ' active ones, but only when Co2FacCalTmp is at least 1. Below that, the handler stops
            ' before sending, although offset and slope were already reset in DevStats._DevStats.
            If (DevStats._DevStats.DevType = 768) Then
                If (DevStats._DevStats.Co2FacCalTmp < 1) Then
                    answer = MessageBox.Show("Factory Calibration Values Are Not Valid" & vbCrLf & "Contact Customer Support", "Factor Restore Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If
                DevStats._DevStats.Co2CalTmp = DevStats._DevStats.Co2FacCalTmp
                DevStats._DevStats.Co2CalZero = DevStats._DevStats.Co2FacCalZero
                DevStats._DevStats.Co2CalSpan = DevStats._DevStats.Co2FacCalSpan
            End If
        ElseIf co2Cal1Point Then

            Try
                ' The CO2 offset is in plain units, not hundredths. For example, reference 450 and
                ' measured 420 add 30.
                DevStats._DevStats.Co2Offset += (ansR1 - ansM1)
            Catch ex As Exception
                MsgBox("Values are too large Or too small, try again")
                Exit Sub
            End Try

        Else
            'Get Slope and Offset from reference points

            If ansR1 > ansR2 Then
                temp = ansR1
                ansR1 = ansR2
                ansR2 = temp
                temp = ansM1
                ansM1 = ansM2
                ansM2 = temp

            End If
            If ((ansR2 - ansR1) < 0.1) Then
                MsgBox("Reference Points Are nearly equal, try again")
                Exit Sub
            End If


            Try
                ' For example, (380, 400) and (1050, 1000) give slope 600 / 670 ≈ 0.896 and offset
                ' 400 − 0.896 × 380 ≈ 59.7. The offset is stored unscaled and Co2Slope becomes ≈
                ' 917.
                slope = (ansR2 - ansR1) / (ansM2 - ansM1)
                offset = (ansR1 - (slope * ansM1))

                DevStats._DevStats.Co2Offset = offset
                DevStats._DevStats.Co2Slope = slope * 1024

            Catch ex As Exception

                MsgBox("Values are too large Or too small, try again")
                Exit Sub
            End Try
        End If

        If SetCalibrationValues() = False Then
            Exit Sub
        End If
        If co2CalRestore = True Then
            MsgBox("CO2 Factory Settings Restored")
        Else
            MsgBox("CO2 Calibration Set")
        End If
    End Sub

    ''' <summary>
    ''' Uses the same capture-before-hide pattern as CO2. Only restore and one-point mode change
    ''' anything, and with neither selected the current values are sent unchanged.
    ''' </summary>
    Private Sub ButtonSetTvocCal_Click(sender As Object, e As EventArgs) Handles ButtonSetTvocCal.Click
        Dim answer, ansR1, ansM1 As Object
        Dim tvocCalRestore As Boolean
        Dim tvocCalibrate As Boolean

        tvocCalRestore = RadioButtonTvocRestore.Checked
        tvocCalibrate = RadioButtonTvoc1Point.Checked

        HideTvocPoints()
        If GetCalibrationValues() = False Then
            Exit Sub
        End If

        ansR1 = NumericUpDownVOCRef1.Value
        ansM1 = NumericUpDownVOCMeas1.Value


        If tvocCalRestore = True Then
            'Restore factory calibration
            DevStats._DevStats.VocOffset = 0
            ' Factory restore requires VocFacCalZeroV of at least 0.04, otherwise the handler
            ' stops before sending. VocOffset has already been cleared in DevStats._DevStats
            ' either way.
            If (DevStats._DevStats.VocFacCalZeroV < 0.04) Then
                answer = MessageBox.Show("Factory Calibration Values Are Not Valid" & vbCrLf & "Contact Customer Support", "Factor Restore Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            DevStats._DevStats.VocCalZeroV = DevStats._DevStats.VocFacCalZeroV
            DevStats._DevStats.VocCalSpanV = DevStats._DevStats.VocFacCalSpanV
            DevStats._DevStats.VocCalSpanPpb = DevStats._DevStats.VocFacCalSpanPpb

        ElseIf tvocCalibrate = True Then

            Try
                ' The offset is in plain units and is added to the VocOffset restored by the
                ' one-point radio.
                DevStats._DevStats.VocOffset += (ansR1 - ansM1)
            Catch ex As Exception

                MsgBox("Values are too large Or too small, try again")
                Exit Sub
            End Try

        End If

        If SetCalibrationValues() = False Then
            Exit Sub
        End If
        If tvocCalRestore = True Then
            MsgBox("TVOC Factory Settings Restored")
        Else
            MsgBox("TVOC Calibration Set")
        End If
    End Sub

    ''' <summary>
    ''' Closes the form when FormMainVELLENO no longer holds a USB device. The timer is stopped
    ''' before the message box because a Windows Forms timer keeps ticking while a modal box is open
    ''' and would otherwise stack further boxes.
    ''' </summary>
    Private Sub TimerCheckUSBConnect_Tick(sender As Object, e As EventArgs) Handles TimerCheckUSBConnect.Tick
        If (FormMainVELLENO.UsbDevice.SpecifiedDevice Is Nothing) Then
            ' No USB device found
            TimerCheckUSBConnect.Enabled = False
            MessageBox.Show("Connect USB cable to device", "Device Disconnected")
            Me.Close()
        Else
            ' Device still attached
        End If

    End Sub
End Class
