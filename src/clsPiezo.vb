' Drives a piezo controller over an FTDI USB link by turning each public call into a one-line
' ASCII text command: a two-letter code from Cmd, optionally followed by numeric arguments
' separated by spaces. Every public method builds that string and passes it to SendPiezoCommand.
' SendPiezoCommand appends a carriage return, encodes the line into the shared CommandBuffer field
' and writes it with the inherited WriteBytes. The get and read methods only send the bare code
' and none of them reads a reply. Exceptions in the public methods are shown in a message box and
' not rethrown, so callers get no failure signal.
Option Explicit On

Imports System.Runtime.InteropServices

Partial Public Class clsPiezo
    Inherits FTDIUSBDevice

    ''' <summary>
    ''' Set only by the constructor; nothing else in this class reads it.
    ''' </summary>
    Private clsFrmMain As frmMain
    ''' <summary>
    ''' Replaced on every send with the ASCII bytes of the last command, including the trailing
    ''' carriage return, so after a call it shows exactly what was written.
    ''' </summary>
    Public CommandBuffer As Byte()


#Region "Piezo Commands"
    ''' <summary>
    ''' A set method and its matching get method share one code and differ only in whether arguments
    ''' follow, for example "Er 1" sets the polarity and a bare "Er" asks for it.
    ''' </summary>
    Public Structure Cmd
        Private Header As Integer
        Public Const ClosedLoopAbsolutePosition As String = "Pt"
        Public Const ClosedLoopRelativePosition As String = "Rb"
        Public Const DerivativeGain As String = "Gd"
        Public Const DiagnosticInformation As String = "Db"
        Public Const EncoderPolarity As String = "Er"
        Public Const FirmwareVersion As String = "V?"
        Public Const IntegrationGain As String = "In"
        Public Const LCDBrightnessContrast As String = "Dy"
        Public Const LowpassCutoffFrequency As String = "Ca"
        Public Const MicrocapSensorMapping As String = "Te"
        Public Const NotchFrequency As String = "Na"
        Public Const OpenLoopVoltage As String = "Pu"
        Public Const PIDGainFilterSettings As String = "Kr"
        Public Const PiezoAccuracy As String = "Eu"
        Public Const PiezoCommandLimits As String = "Se"
        Public Const PiezoStepTrigger As String = "Pa"
        Public Const ProportionalGain As String = "Pr"
        Public Const UpdateNonVolatileMemory As String = "He"
    End Structure

#End Region

#Region "Class Methods"

#Region "Set Methods"

    Public Sub SetDerivativeGain(ByVal gain As Double)
        Try
            Dim cmdString As String
            ' CStr formats with the current culture. A gain of 0.25 goes out as "Gd 0.25" on a
            ' system that uses a period, but as "Gd 0,25" where the decimal separator is a comma.
            cmdString = Cmd.DerivativeGain & " " & CStr(gain)
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            ' Any exception from building or writing the command is shown with its stack trace and
            ' swallowed, so the caller cannot tell that nothing was sent.
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    Public Sub SetEncoderPolarity(ByVal polarity As Integer)
        Try
            Dim cmdString As String
            ' The integer is sent unchecked, so any value reaches the device, e.g. 1 gives "Er 1".
            cmdString = Cmd.EncoderPolarity & " " & CStr(polarity)
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    Public Sub SetIntegrationGain(ByVal gain As Double)
        Try
            Dim cmdString As String
            cmdString = Cmd.IntegrationGain & " " & CStr(gain)
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    Public Sub SetLCDBrightnessContrast(ByVal brightness As Integer, ByVal contrast As Integer)
        Try
            Dim cmdString As String
            ' Brightness comes before contrast, so 50 and 30 give "Dy 50 30".
            cmdString = Cmd.LCDBrightnessContrast & " " & CStr(brightness) & " " & CStr(contrast)
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    Public Sub SetLowpassCutoffFrequency(ByVal frequency As Double)
        Try
            Dim cmdString As String
            cmdString = Cmd.LowpassCutoffFrequency & " " & CStr(frequency)
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    Public Sub SetMicrocapSensorMapping(ByVal fullscaleDistance As Double, ByVal lowerLimit As Double, ByVal upperLimit As Double)
        Try
            Dim cmdString As String
            ' The argument order is full-scale distance, then lower limit, then upper limit, e.g.
            ' 100, 0, 100 gives "Te 100 0 100".
            cmdString = Cmd.MicrocapSensorMapping & " " & CStr(fullscaleDistance) & " " & CStr(lowerLimit) & " " & CStr(upperLimit)
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try

    End Sub

    Public Sub SetNotchFrequency(ByVal centerFrequency As Double, ByVal bandwidth As Double)
        Try
            Dim cmdString As String
            ' Centre frequency comes before bandwidth, e.g. 500 and 50 give "Na 500 50".
            cmdString = Cmd.NotchFrequency & " " & CStr(centerFrequency) & " " & CStr(bandwidth)
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try

    End Sub

    Public Sub SetPiezoCommandLimits(ByVal lowerLimit As Double, ByVal upperLimit As Double)
        Try
            Dim cmdString As String
            ' Lower limit comes before upper limit; the order of the two values is not checked
            ' here.
            cmdString = Cmd.PiezoCommandLimits & " " & CStr(lowerLimit) & " " & CStr(upperLimit)
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    Public Sub SetProportionalGain(ByVal gain As Double)
        Try
            Dim cmdString As String
            cmdString = Cmd.ProportionalGain & " " & CStr(gain)
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    Public Sub SetPiezoStepTrigger(ByVal stepSize As Double, ByVal triggersPerStep As Integer, ByVal triggerPolarity As Integer)
        Try
            Dim cmdString As String
            ' A fractional step size is followed by two integers, e.g. 0.5, 1, 0 gives "Pa 0.5 1
            ' 0".
            cmdString = Cmd.PiezoStepTrigger & " " & CStr(stepSize) & " " & CStr(triggersPerStep) & " " & CStr(triggerPolarity)
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Although it sits with the set methods, it sends the bare "Db" code with no arguments.
    ''' </summary>
    Public Sub GetDiagnosticInformation()
        Try
            Dim cmdString As String = Cmd.DiagnosticInformation
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

#End Region

#Region "Get Methods"

    Public Sub GetEncoderPolarity()
        Try
            ' Sends the same code as SetEncoderPolarity but with no argument after it.
            Dim cmdString As String = Cmd.EncoderPolarity
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    Public Sub GetFirmwareVersion()
        Try
            Dim cmdString As String = Cmd.FirmwareVersion
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    Public Sub GetMicrocapSensorMapping()
        Try
            Dim cmdString As String = Cmd.MicrocapSensorMapping
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    Public Sub GetPiezoAccuracy()
        Try
            Dim cmdString As String = Cmd.PiezoAccuracy
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub


    Public Sub GetPiezoCommandLimits()
        Try
            Dim cmdString As String = Cmd.PiezoCommandLimits
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    Public Sub ReadPIDGainFilterSettings()
        Try
            Dim cmdString As String = Cmd.PIDGainFilterSettings
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

#End Region

#Region "Execution Methods"

    ''' <summary>
    ''' Takes no arguments and sends only the code and the carriage return.
    ''' </summary>
    Public Sub UpdateNonVolatileMemory()
        Try
            Dim cmdString As String = Cmd.UpdateNonVolatileMemory
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the closed-loop absolute code bare; MovePiezoAbsolute sends the same code with a
    ''' target when modeSelect is 0.
    ''' </summary>
    Public Sub ReadPiezoPosition()
        Try
            Dim cmdString As String = Cmd.ClosedLoopAbsolutePosition
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the open-loop code bare; it pairs with MovePiezoAbsolute when modeSelect is 1.
    ''' </summary>
    Public Sub ReadPiezoVoltage()
        Try
            Dim cmdString As String = Cmd.OpenLoopVoltage
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    Public Sub MovePiezoAbsolute(ByVal modeSelect As Integer, ByVal data As Double)
        Try
            Dim cmdString As String = String.Empty
            ' modeSelect 0 picks a closed-loop position and 1 picks an open-loop voltage, so (0,
            ' 12.5) sends "Pt 12.5" and (1, 40) sends "Pu 40".
            Select Case modeSelect
                Case 0
                    cmdString = Cmd.ClosedLoopAbsolutePosition & " " & CStr(data)
                Case 1
                    cmdString = Cmd.OpenLoopVoltage & " " & CStr(data)
            End Select
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    Public Sub MovePiezoRelative(ByVal modeSelect As Integer, ByVal data As Double)
        Try
            Dim cmdString As String = String.Empty
            ' In mode 0 the value is an offset, so (0, -2) sends "Rb -2".
            Select Case modeSelect
                Case 0
                    cmdString = Cmd.ClosedLoopRelativePosition & " " & CStr(data)
                Case 1

            End Select
            SendPiezoCommand(cmdString, True)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Puts the command line into CommandBuffer as ASCII, ended by a carriage return when
    ''' appendReturn is True, and writes it to the device.
    ''' </summary>
    Private Sub SendPiezoCommand(ByVal cmdString As String, ByVal appendReturn As Boolean)
        ' Every caller in this class passes True, so each command goes out as one line ended by a
        ' carriage return.
        If appendReturn Then cmdString &= vbCr
        ' Encoding.ASCII replaces any character outside ASCII with "?". The codes, spaces and CStr
        ' digits here are normally plain ASCII. A new array is assigned on each call, so the field
        ' never keeps bytes from an earlier, longer command.
        CommandBuffer = System.Text.Encoding.ASCII.GetBytes(cmdString)
        ' WriteBytes is inherited from FTDIUSBDevice and writes the buffer just built.
        WriteBytes(CommandBuffer)
    End Sub

#End Region


#End Region

#Region "Class Initialization"
    ''' <summary>
    ''' Only stores the form reference and opens no device connection here.
    ''' </summary>
    Public Sub New(ByVal frm As frmMain)
        Try
            clsFrmMain = frm
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub
#End Region

End Class
