' Stand-in for FTDI's D2XX managed driver (FTD2XX_NET) and the piezo controller behind it, which
' can't be had here. It opens device 0 and prints each write on standard output, a carriage return
' shown as \r. It sends no replies.
Namespace Global.FTD2XX_NET
    Public Class FTDI
        Public Enum FT_STATUS
            FT_OK
            FT_DEVICE_NOT_FOUND
            FT_DEVICE_NOT_OPENED
        End Enum

        Private IsOpen As Boolean

        Public Function OpenByIndex(ByVal index As UInteger) As FT_STATUS
            IsOpen = (index = 0)
            Return If(IsOpen, FT_STATUS.FT_OK, FT_STATUS.FT_DEVICE_NOT_FOUND)
        End Function

        Public Function Write(ByVal dataBuffer As Byte(), ByVal numBytesToWrite As Integer, ByRef numBytesWritten As UInteger) As FT_STATUS
            If Not IsOpen Then Return FT_STATUS.FT_DEVICE_NOT_OPENED
            Console.WriteLine(System.Text.Encoding.ASCII.GetString(dataBuffer, 0, numBytesToWrite).Replace(vbCr, "\r"))
            numBytesWritten = CUInt(numBytesToWrite)
            Return FT_STATUS.FT_OK
        End Function
    End Class
End Namespace
