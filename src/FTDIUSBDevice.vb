Imports FTD2XX_NET

''' <summary>
''' The FTDI USB link under clsPiezo: opens the first FTDI device through the D2XX driver and
''' writes byte arrays to it. A status other than FT_OK becomes an exception.
''' </summary>
Public Class FTDIUSBDevice
    Private ReadOnly Device As New FTDI

#Region "Class Methods"
    Protected Sub WriteBytes(ByVal buffer As Byte())
        Dim bytesWritten As UInteger
        CheckStatus(Device.Write(buffer, buffer.Length, bytesWritten))
    End Sub

    Private Shared Sub CheckStatus(ByVal status As FTDI.FT_STATUS)
        If status <> FTDI.FT_STATUS.FT_OK Then Throw New Exception("FTDI device: " & status.ToString())
    End Sub
#End Region

#Region "Class Initialization"
    Public Sub New()
        Try
            CheckStatus(Device.OpenByIndex(0))
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub
#End Region

End Class
