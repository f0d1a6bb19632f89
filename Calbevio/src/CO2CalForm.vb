' Walks the user through calibrating the tester's CO2 sensor against a gas of known concentration.
' On opening, a start-up timer connects through the main form, powers the sensors and waits for
' the gas pressure to be in range, then hands over to a main timer. Each main tick checks pressure
' and samples CO2 into a one-minute ring buffer. While calibrating, it also compares the running
' average and per-minute rate against a band around the entered concentration, and writes the
' calibration to the device once both pass. The button caption ("Calibrate" or "Cancel") tells
' every handler whether a calibration is running, and lblGasDurationTime's text serves as the
' counter of consecutive good-pressure ticks.
Imports System.Threading

Partial Public Class CO2CalForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Tester driver handed in by the main form; every sensor read and device command goes through
    ''' it.
    ''' </summary>
    Private mF6000Driver As Seldevio.Calbevio.F5E.Driver

    ''' <summary>
    ''' Owner form that opens and closes the device connection.
    ''' </summary>
    Private mMainForm As MainForm

    ''' <summary>
    ''' Set once the main form has opened the device; on closing, shutdown commands are sent to the
    ''' device only when this is set.
    ''' </summary>
    Private mDeviceOpen As Boolean

    ''' <summary>
    ''' Exposed through WasAborted; set when no tester is found or when the device stops responding
    ''' during calibration.
    ''' </summary>
    Private mWasAborted As Boolean

    ''' <summary>
    ''' Set when the device stopped responding, so FormClosing skips the device commands and only
    ''' closes the connection.
    ''' </summary>
    Private mForceClose As Boolean

    ''' <summary>
    ''' Keeps tmrStartUpCheck_Tick from running its body while a previous tick is still inside it.
    ''' </summary>
    Private mTmrCheckWasRunning As Boolean

    Private mFWVersion As Single

    ''' <summary>
    ''' Toggled on every out-of-range pressure read, so the " *" marker is appended on alternate
    ''' ticks and appears to flash.
    ''' </summary>
    Private mGasPressureOk As Boolean

    ''' <summary>
    ''' Sample concentration captured when calibration starts; the acceptance band is built around
    ''' it.
    ''' </summary>
    Private mValue As Integer

    ''' <summary>
    ''' Baseline for the per-minute rate: seeded by the first sample after a buffer reset and
    ''' replaced by the latest average each time the buffer wraps.
    ''' </summary>
    Private mFirstCO2Reading As Single

    '1 minute sample values (this will be called once a secondd)
    Private mSampleValues(59) As Integer
    ''' <summary>
    ''' Next slot to write; it wraps from 59 back to 0, and reaching 0 marks a full minute of
    ''' samples.
    ''' </summary>
    Private mSampleValuesIndex As Integer
    ''' <summary>
    ''' Number of filled slots, capped at 60, used as the averaging divisor.
    ''' </summary>
    Private mSampleValuesCount As Integer

    ''' <summary>
    ''' Inclusive acceptance band for the averaged reading, set in btnGoStop_Click.
    ''' </summary>
    Private mAcceptableValueHigh As Integer
    Private mAcceptableValueLow As Integer

    ''' <summary>
    ''' Change in the averaged reading over the last full minute, in ppm per minute; positive means
    ''' rising.
    ''' </summary>
    Private mValueChangeAverage As Single

    ''' <summary>
    ''' Becomes True once the first full minute since the last reset has produced a rate; before
    ''' that the rate is neither shown nor judged.
    ''' </summary>
    Private mCO2Changing As Boolean

    ''' <summary>
    ''' Counts main ticks once the acceptance checks have begun; it is reset to 0 on each start.
    ''' </summary>
    Private mExtraTime As Integer

    'gas duration in seconds before the rate is evaluated
    Private Const mRateOK As Integer = 180

    ''' <summary>
    ''' More extra ticks than this aborts the calibration.
    ''' </summary>
    Private Const mMaxExtraTime As Integer = 600
    ''' <summary>
    ''' Half width of the acceptance band, in ppm.
    ''' </summary>
    Private Const mRange As Integer = 200
    ''' <summary>
    ''' A rate whose magnitude is below this, in ppm per minute, counts as stable.
    ''' </summary>
    Private Const mRateDifference As Single = 20
    ''' <summary>
    ''' Pressure must be above this and below mPressureAbort, both exclusive, to count as good gas
    ''' flow.
    ''' </summary>
    Private Const mTransducerDifference As Single = 0.4
    Private Const mPressureAbort As Single = 10

    Public ReadOnly Property WasAborted() As Boolean
        Get
            Return mWasAborted
        End Get
    End Property

    ''' <summary>
    ''' Shows the searching instructions and starts the start-up timer, which does the actual
    ''' connection work.
    ''' </summary>
    Public Sub New(ByVal theMainForm As MainForm, ByVal theF6000Driver As Seldevio.Calbevio.F5E.Driver)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mcontrolCO2Action(0)

        progressBar1.Value = 0
        mTmrCheckWasRunning = False
        mDeviceOpen = False
        mStartFlag = False
        mFWVersion = 0
        mF6000Driver = theF6000Driver
        mMainForm = theMainForm
        tmrStartUpCheck.Enabled = True
        mWasAborted = False
        mForceClose = False
    End Sub

    ''' <summary>
    ''' Maps a state code to the instruction text: 0 searching, 1 air flow, 2 ready, 3 started, 4 to
    ''' 6 waiting on the rate, the reading or both, and 7 no tester. Any other code assigns Nothing.
    ''' Selecting lbl1 moves focus away from the instructions box.
    ''' </summary>
    Private Sub mcontrolCO2Action(ByVal i As Integer)

        Dim displayTextForTask As String

        Select Case i
            Case 0
                'StartingUp the F6XXX
                displayTextForTask = "Searching for F6xxx unit." + vbCrLf + "Please ensure it is connected and turned on"

            Case 1
                'Once we have established the start up values
                displayTextForTask = "Start the air flow" + vbCrLf + "Waiting for air flow to be adequate..."

            Case 2
                'Ready to Calibrate 
                displayTextForTask = "Ready to calibrate" + vbCrLf + vbCrLf + "1. Set the calibration gas concentration." + vbCrLf + "2. Press ‘Calibrate’ to start the calibration sequence." + vbCrLf + vbCrLf + "Notes" + vbCrLf + " - If the pressure reading has a flashing * this means the flow is too low."

            Case 3
                displayTextForTask = "Calibration sequence started." + vbCrLf + _
                    "The existing air inside the CO2 manifold will now be purged and replaced with the calibration gas." + vbCrLf + _
                    "Once the rate of change has stabilised the CO2 reading will automatically be recalibrated."

            Case 4
                'Co2 Reading Ok but waiting for rate ok
                displayTextForTask = "Reading ok but waiting for rate to be ok." + vbCrLf + "If this takes more than 10 minues, the sensor may need to be replaced."

            Case 5
                'Rate ok but reading bad
                displayTextForTask = "Rate ok but reading unacceptable, waiting for reading to be acceptable." + vbCrLf + "If this takes more than 10 minues, the sensor may need to be replaced."

            Case 6
                'waiting for both
                displayTextForTask = "Waiting for both reading and rate to be acceptable." + vbCrLf + "If this takes more than 10 minues, the sensor may need to be replaced."

            Case 7
                'Error STate
                displayTextForTask = "No tester attached." + vbCrLf + "Please close this window, connect the tester and try again."

        End Select

        tbInstructions.Text = displayTextForTask
        lbl1.Select()

    End Sub

    ''' <summary>
    ''' Returns the form to the ready state and clears the buffer, rate and changing flag so the
    ''' next start measures from scratch. It leaves lblGasDurationTime and mExtraTime alone.
    ''' </summary>
    Private Sub mResetClickToCal()

        'reset ui controls
        btnGoStop.Text = "Calibrate"
        btnGoStop.Enabled = True
        mcontrolCO2Action(2)
        lblCO2Rate.Text = "?? ppm/min"
        lblCO2Reading.Text = "?? ppm"
        nudSampleConcentration.Enabled = True
        lblGasPressureValue.Text = "??"

        'reset all other variables that effect the sample outcome of readings
        mSampleValuesCount = 0
        mSampleValuesIndex = 0
        mValueChangeAverage = 0
        mCO2Changing = False

    End Sub

    Private Sub btnGoStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGoStop.Click

        If (btnGoStop.Text = "Calibrate") Then

            ' This text is written by mComputeCO2Reading when the average is 9999 or more, and by
            ' mResetClickToCal, so no valid reading is on screen.
            If lblCO2Reading.Text = "?? ppm" Then
                MessageBox.Show("Cannot calibrate, invalid CO2 reading - turn off the calibration gas supply.")
                Return
            End If

            ' prevent from changing value of CO2 sample concentration
            nudSampleConcentration.Enabled = False

            mValue = CInt(Fix(nudSampleConcentration.Value))

            ' Examples: 1000 gives 800 to 1200; 150 gives -50, clamped to 0, and 350; 0 gives 0 to
            ' 200.
            If mValue = 0 Then
                mAcceptableValueLow = 0
                mAcceptableValueHigh = mRange
            Else
                mAcceptableValueLow = mValue - mRange
                mAcceptableValueHigh = mValue + mRange
            End If

            If mAcceptableValueLow < 0 Then
                mAcceptableValueLow = 0
            End If

            If mAcceptableValueHigh < 0 Then
                mAcceptableValueHigh = 0
            End If

            ' lblGasDurationTime keeps counting from before the start. If pressure has already
            ' been good for more than 180 ticks, the checks begin as soon as the first minute of
            ' samples is in.
            btnGoStop.Text = "Cancel"

            'these should be set to 0 when its started
            mSampleValuesCount = 0
            mSampleValuesIndex = 0
            mValueChangeAverage = 0
            mCO2Changing = False

            ' Makes the next main tick put "Calibrating CO2" on the device screen.
            mStartFlag = True

            'Wait a moment prior to start the actual Calibration sequence on PC
            Thread.Sleep(500)

            'NOW START CAL SEQUENCE ON THE PC
            mFirstCO2Reading = mGetCO2Reading()

            mExtraTime = 0

            mcontrolCO2Action(3)

        Else

            ' Cancel Button is pressed and reset so it is ready for fresh start
            mResetClickToCal()
            MessageBox.Show("Aborted - turn off the calibration gas supply.")

        End If

    End Sub

    ''' <summary>
    ''' Returns the CO2 reading; all other outputs are discarded.
    ''' </summary>
    Private Function mGetCO2Reading() As Integer

        Dim batteryPercent As Integer = 0

        Dim airTemp As Integer = 0

        Dim ambientTemp As Integer = 0
        Dim oxygen As Single = 0.0
        Dim pressure As Single = 0.0
        Dim co As Single = 0.0
        Dim co2 As Integer = 0
        Dim flow As Integer = 0
        Dim dewpoint As Single = 0.0
        Dim gas As Boolean = False

        Dim extOil As Integer = 0
        Dim extFlow As Integer = 0
        Dim onBattery As Boolean = False
        Dim rawDewpoint As Single = 0.0

        mF6000Driver.ReadSensorValues(onBattery, batteryPercent, airTemp, ambientTemp, oxygen, pressure, co, _
                                      co2, flow, dewpoint, gas, extOil, extFlow, _
                                      rawDewpoint)

        Return co2

    End Function

    Private mCO2Value As Integer

    Private mAverageCO2 As Single

    Private mStartFlag As Boolean

    ''' <summary>
    ''' Adds one sample to the 60-slot ring buffer, shows the average of the filled slots, and
    ''' derives the rate once per 60 samples. Example: after a reset the first reading is 400, and
    ''' 60 samples later the average is 430. The rate becomes 30.00 ppm/min and 430 becomes the next
    ''' baseline.
    ''' </summary>
    Private Sub mComputeCO2Reading()

        mCO2Value = mGetCO2Reading()

        mSampleValues(mSampleValuesIndex) = mCO2Value

        mSampleValuesIndex = mSampleValuesIndex + 1

        ' The count is zero only for the first sample after a reset, which seeds the baseline.
        If mSampleValuesCount = 0 Then
            mFirstCO2Reading = mCO2Value
        End If

        If mSampleValuesCount < 60 Then
            mSampleValuesCount = mSampleValuesCount + 1
        End If


        If mSampleValuesIndex > 59 Then
            mSampleValuesIndex = 0
        End If

        mAverageCO2 = 0

        ' Index and count restart together, so until the buffer fills, slots 0 to count-1 are
        ' exactly the filled ones. The count is at least 1 here, so the divisor is never zero.
        For index As Integer = 0 To mSampleValuesCount - 1
            mAverageCO2 = mAverageCO2 + mSampleValues(index)
        Next

        mAverageCO2 = mAverageCO2 / mSampleValuesCount

        If mAverageCO2 < 9999 Then
            lblCO2Reading.Text = CInt(Fix(mAverageCO2)).ToString + " ppm"
        Else
            lblCO2Reading.Text = "?? ppm"
        End If

        ' check if a minute has elapsed yet
        If mSampleValuesIndex = 0 Then
            mValueChangeAverage = mAverageCO2 - mFirstCO2Reading
            mFirstCO2Reading = mAverageCO2
            mCO2Changing = True
        End If

        ' The rate is shown only after more than 60 good-pressure ticks and a completed minute of
        ' samples.
        If Integer.Parse(lblGasDurationTime.Text) > 60 AndAlso mCO2Changing Then
            lblCO2Rate.Text = mValueChangeAverage.ToString("0.00") + " ppm/min"
        Else
            lblCO2Rate.Text = "?? ppm/min"
        End If

    End Sub

    ''' <summary>
    ''' Both timers stop first, so no tick talks to the device during shutdown. A forced close only
    ''' closes the connection. Otherwise the sensors are powered off, the device shows "Awaiting
    ''' reset..." and is reset before the connection is closed.
    ''' </summary>
    Private Sub CO2CalForm_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        tmrMain.Enabled = False
        tmrStartUpCheck.Enabled = False

        If Not mForceClose Then

            If btnGoStop.Text <> "Calibrate" Then
                mResetClickToCal()
            End If

            If mDeviceOpen Then
                mF6000Driver.SetSensorsPower(False)
                mF6000Driver.SetPCScreen()
                mF6000Driver.SetPCText(6, "C"c, 240, 100, "Awaiting reset...")
                mF6000Driver.ResetF5E()
                mMainForm.CloseDevice(True, False)
                Return
            End If

        Else

            mMainForm.CloseDevice(True, False)

        End If
    End Sub

    Private Sub tmrStartUpCheck_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrStartUpCheck.Tick

        ' do not run again while a previous tick is still being processed
        If Not mTmrCheckWasRunning Then

            mTmrCheckWasRunning = True

            ' Each open attempt steps the bar once. A failed attempt stops this timer, and once
            ' the device is open only the pressure branch runs.
            If progressBar1.Value < 100 Then

                ' If the device is not open, then try to open it
                If Not mDeviceOpen Then

                    ' Open the connection
                    If mMainForm.OpenDevice(True, False) Then

                        mDeviceOpen = True

                        ' Read the firmware for the current tester.
                        Dim ver As Integer = mF6000Driver.ReadFWVersion()

                        mFWVersion = ver

                        'the version is sent as xxyy, so divide by 100 to get xx.yy
                        mFWVersion = mFWVersion / 100

                        ' communication is working, show the readings and instructions

                        progressBar1.Visible = False

                        lblGasPressureValue.Visible = True
                        lblGasPressure.Visible = True
                        lblGasDurationTime.Visible = True
                        lblGasDuration.Visible = True

                        mF6000Driver.SetSensorsPower(True)

                        mF6000Driver.SetPCControl()
                        mF6000Driver.SetPCScreen()
                        mF6000Driver.SetPCText(6, "C"c, 240, 100, "Checking pressure")

                        mcontrolCO2Action(2)
                        lblGasDurationTime.Text = "0"

                    Else
                        ' no tester found
                        mcontrolCO2Action(7)

                        progressBar1.Visible = False
                        mWasAborted = True

                        tmrStartUpCheck.Enabled = False
                    End If

                    progressBar1.PerformStep()

                ElseIf mCalCo2Start() Then
                    ' if the device is already opened, check the pressure

                    'Once all is checked out - stop bootup timer and start controlling machine
                    tmrStartUpCheck.Enabled = False

                    btnGoStop.Enabled = True
                    tmrMain.Enabled = True
                End If

            Else

                progressBar1.Value = 0

            End If

            mTmrCheckWasRunning = False

        End If
    End Sub

    'the pressure is checked here

    Private Function mCalCo2Start() As Boolean

        ' Reads all sensors and shows the pressure. Good pressure adds one to the tick counter in
        ' lblGasDurationTime and returns True. Bad pressure returns False and clears the buffer
        ' and changing flag, so averaging and the rate restart; only tmrMain_Tick's idle path
        ' resets the counter itself.
        Dim batteryPercent As Integer = 0

        Dim airTemp As Integer = 0

        Dim ambientTemp As Integer = 0
        Dim oxygen As Single = 0.0
        Dim pressure As Single = 0.0
        Dim co As Single = 0.0
        Dim co2 As Integer = 0
        Dim flow As Integer = 0
        Dim dewpoint As Single = 0.0
        Dim gas As Boolean = False

        Dim extOil As Integer = 0
        Dim extFlow As Integer = 0
        Dim onBattery As Boolean = False
        Dim rawDewpoint As Single = 0.0

        mF6000Driver.ReadSensorValues(onBattery, batteryPercent, airTemp, ambientTemp, oxygen, pressure, co, _
                                       co2, flow, dewpoint, gas, extOil, extFlow, _
                                       rawDewpoint)

        lblGasPressureValue.Text = pressure.ToString("0.0") + " bar"

        ' Example: 2.5 bar passes; 0.4 bar and 10.0 bar both fail.
        If pressure > mTransducerDifference AndAlso pressure < mPressureAbort Then

            lblGasDurationTime.Text = (Integer.Parse(lblGasDurationTime.Text) + 1).ToString()
            Return True

        Else
            ' Force the cal to restart when pressure drop is encountered
            mCO2Changing = False
            mSampleValuesIndex = 0
            mSampleValuesCount = 0

            ' flash the gas pressure warning
            If Not mGasPressureOk Then

                mGasPressureOk = True
                lblGasPressureValue.Text = lblGasPressureValue.Text + " *"

            Else

                mGasPressureOk = False

            End If

            Return False

        End If

    End Function

    ''' <summary>
    ''' Runs on each tmrMain tick along two paths chosen by the button caption: calibrating, or idle
    ''' while waiting for the user.
    ''' </summary>
    Private Sub tmrMain_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrMain.Tick

        If btnGoStop.Text <> "Calibrate" Then

            If Not mCalCo2Start() Then

                Dim dateCheck As DateTime = mF6000Driver.GetCalDate()
                ' GetCalDate returning DateTime.MinValue is taken as the device not responding.
                ' The form then closes with mForceClose set. Any other result means only the
                ' pressure failed, and the form returns to ready.
                If dateCheck = DateTime.MinValue Then
                    tmrMain.Enabled = False
                    MessageBox.Show("Calibration aborted because device stopped responding - turn off the calibration gas supply.")

                    mForceClose = True
                    mWasAborted = True

                    Close()
                Else

                    mResetClickToCal()
                    MessageBox.Show("Calibration aborted because pressure dropped too low - turn off the calibration gas supply.")

                End If

                Return
            End If

            ' Happens once per start, on the first tick with good pressure.
            If mStartFlag Then
                mStartFlag = False
                mF6000Driver.SetPCScreen()
                mF6000Driver.SetPCText(6, "C"c, 240, 100, "Calibrating CO2")
            End If

            mComputeCO2Reading()

            ' Acceptance is judged only after 180 s of good gas pressure, and once a first rate
            ' has been measured over a minute of samples. After that, more than 600 further
            ' ticks (about 10 minutes, as the instructions warn) aborts the calibration.
            If Integer.Parse(lblGasDurationTime.Text) > mRateOK AndAlso mCO2Changing Then

                mExtraTime = mExtraTime + 1

                If mExtraTime > mMaxExtraTime Then

                    'abort and show error
                    mResetClickToCal()

                    MessageBox.Show("Calibration has taken too long! - Aborted" & vbCrLf + "Turn off the calibration gas supply.")

                    Return

                ElseIf mAverageCO2 >= mAcceptableValueLow AndAlso mAverageCO2 <= mAcceptableValueHigh AndAlso Math.Abs(mValueChangeAverage) < mRateDifference Then

                    mF6000Driver.SetCO2Calibration(CInt(Fix(nudSampleConcentration.Value)))
                    mF6000Driver.AddCO2CalRecord(CInt(Fix(mAverageCO2)), CInt(Fix(nudSampleConcentration.Value)))
                    mResetClickToCal()

                    mF6000Driver.SetSensorsPower(False)
                    Thread.Sleep(500)
                    mF6000Driver.SetSensorsPower(True)
                    Thread.Sleep(100)

                    'show complete
                    MessageBox.Show("Calibrated OK - turn off the calibration gas supply.")

                ElseIf mAverageCO2 >= mAcceptableValueLow AndAlso mAverageCO2 <= mAcceptableValueHigh AndAlso Math.Abs(mValueChangeAverage) >= mRateDifference Then

                    mcontrolCO2Action(4)

                ElseIf mAverageCO2 < mAcceptableValueLow OrElse mAverageCO2 > mAcceptableValueHigh Then

                    If Math.Abs(mValueChangeAverage) < mRateDifference Then

                        mcontrolCO2Action(5)

                    End If

                End If

                ' This runs after the chain whatever branch was taken. After a success,
                ' mValueChangeAverage is already 0, so it does not fire.
                If (mAverageCO2 < mAcceptableValueLow OrElse mAverageCO2 > mAcceptableValueHigh) AndAlso Math.Abs(mValueChangeAverage) >= mRateDifference Then
                    mcontrolCO2Action(6)
                End If

            End If

        Else
            ' Go back to click to cal
            mComputeCO2Reading()

            ' Outside calibration the reading keeps updating. A pressure failure resets the
            ' good-pressure counter to 0 and disables the button until pressure recovers.
            If Not mCalCo2Start() Then

                'sets up the instructions for the start up part
                lblGasDurationTime.Text = "0"
                btnGoStop.Enabled = False

                mF6000Driver.SetPCScreen()
                mF6000Driver.SetPCText(6, "C"c, 240, 100, "Checking pressure")
                Return

            End If

            btnGoStop.Enabled = True

            mF6000Driver.SetPCScreen()
            mF6000Driver.SetPCText(6, "C"c, 240, 100, "Pressure Ok")

        End If
    End Sub

End Class
