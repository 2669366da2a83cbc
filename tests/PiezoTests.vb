Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' Each test reads the line that reaches the FTDI stand-in, which prints every write with its
''' carriage return shown as \r. The culture is fixed because CStr follows it.
''' </summary>
Public Class PiezoTests

    ''' <summary>
    ''' Redirects Console.Out to a StringWriter while the action runs, so the stub's WriteLine
    ''' output is captured; Finally restores standard output even if the action throws.
    ''' </summary>
    Private Shared Function Sent(ByVal send As Action) As String
        Dim output As New StringWriter
        Dim standardOutput As TextWriter = Console.Out
        ' Set before sending so numbers format with a point, e.g. 12.5 becomes "12.5"; it stays
        ' set on this thread afterwards.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Console.SetOut(output)
        Try
            send()
        Finally
            Console.SetOut(standardOutput)
        End Try
        Return output.ToString()
    End Function

    <Fact>
    Public Sub StartSendsTheChosenCommandFromTheWindow()
        Using frm As New frmMain
            ' Show raises Load, which creates the clsPiezo and fills the command list; without it
            ' the selection below finds no item.
            frm.Show()
            frm.cboCommand.SelectedItem = "SetNotchFrequency"
            frm.txtArguments.Text = "1000.5 50"
            ' VB strings have no escapes, so "\r" is a literal backslash and r, matching the
            ' stub's display; Environment.NewLine comes from its WriteLine.
            Assert.Equal("Na 1000.5 50\r" & Environment.NewLine, Sent(AddressOf frm.btnSend.PerformClick))
        End Using
    End Sub

    ''' <summary>
    ''' Rows give the method name, its space-separated argument text and the expected line; "0 12.5"
    ''' and "1 30" show the first argument choosing between Pt and Pu.
    ''' </summary>
    <Theory>
    <InlineData("MovePiezoAbsolute", "0 12.5", "Pt 12.5\r")>
    <InlineData("MovePiezoRelative", "0 -2.5", "Rb -2.5\r")>
    <InlineData("MovePiezoAbsolute", "1 30", "Pu 30\r")>
    <InlineData("ReadPiezoPosition", "", "Pt\r")>
    <InlineData("ReadPiezoVoltage", "", "Pu\r")>
    <InlineData("SetProportionalGain", "0.25", "Pr 0.25\r")>
    <InlineData("SetIntegrationGain", "1.5", "In 1.5\r")>
    <InlineData("SetDerivativeGain", "0.01", "Gd 0.01\r")>
    <InlineData("ReadPIDGainFilterSettings", "", "Kr\r")>
    <InlineData("SetLowpassCutoffFrequency", "200", "Ca 200\r")>
    <InlineData("SetNotchFrequency", "1000.5 50", "Na 1000.5 50\r")>
    <InlineData("SetPiezoCommandLimits", "-10 150", "Se -10 150\r")>
    <InlineData("GetPiezoCommandLimits", "", "Se\r")>
    <InlineData("SetMicrocapSensorMapping", "100 -5 105", "Te 100 -5 105\r")>
    <InlineData("GetMicrocapSensorMapping", "", "Te\r")>
    <InlineData("SetEncoderPolarity", "1", "Er 1\r")>
    <InlineData("GetEncoderPolarity", "", "Er\r")>
    <InlineData("SetPiezoStepTrigger", "0.5 2 1", "Pa 0.5 2 1\r")>
    <InlineData("SetLCDBrightnessContrast", "5 10", "Dy 5 10\r")>
    <InlineData("GetFirmwareVersion", "", "V?\r")>
    <InlineData("GetDiagnosticInformation", "", "Db\r")>
    <InlineData("GetPiezoAccuracy", "", "Eu\r")>
    <InlineData("UpdateNonVolatileMemory", "", "He\r")>
    Public Sub EachCommandSendsItsLine(ByVal command As String, ByVal arguments As String, ByVal line As String)
        Dim piezo As New clsPiezo(Nothing)
        ' Typed Object() because CallByName takes a ParamArray of Object; each element stays a
        ' String for late binding to convert.
        Dim args As Object() = arguments.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(line & Environment.NewLine, Sent(Sub() CallByName(piezo, command, CallType.Method, args)))
    End Sub

End Class
