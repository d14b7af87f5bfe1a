Imports Ralrolor.MSP
Imports Xunit

''' <summary>
''' Covers three things: a packed command read back as a frame, the CRC routine against a known
''' check value, and a handheld frame's CRC catching a one-byte change.
''' </summary>
Public Class MessageTests

    <Fact>
    Public Sub PackedCommandReadsBackAsFrameWithSameFields()
        Dim cmd As New CMD_GET_SET_RTCLOCK
        cmd.Cmd_DestAddress = "1.240.16"
        cmd.Cmd_Operation = CMD_GET_SET_RTCLOCK.EGetSetRTClockOperation.SET_RTCLOCK
        cmd.Cmd_DateTime = New DateTime(2020, 3, 4, 5, 6, 7)
        cmd.Pack()
        ' SetCRC runs after Pack so the CRC covers the final packed fields; CheckCRC on the
        ' read-back frame depends on this order.
        cmd.Command.SetCRC()
        Dim raw As Byte() = cmd.Command.GetRaw()

        ' Read back the way Communicator.TransactIteration does: header, data, extended address.
        Dim rsp As New CMessage
        rsp.Header = raw.Take(CMessage.HeaderLength).ToArray()
        ' rsp.Length is read only after Header has been set, so Header must be assigned first.
        rsp.Data = raw.Skip(CMessage.HeaderLength).Take(rsp.Length).ToArray()
        ' The last six bytes hold the extended destination and source addresses, three bytes each,
        ' as the asserts below check.
        rsp.ExtendedAddress = raw.Skip(raw.Length - 6).ToArray()

        ' 12 header bytes + 10 data bytes + 6 extended-address bytes = 28.
        Assert.Equal(12 + 10 + 6, raw.Length)
        Assert.True(rsp.CheckCRC())
        Assert.Equal(CMessage.EPreamble1.COMMAND, rsp.Preamble1)
        Assert.Equal(CMessage.EPreamble2.EXTENDED_ADDRESSING, rsp.Preamble2)
        Assert.Equal(CByte(CMessage.ECommand1.CMD_GET_SET_RTCLOCK), rsp.Command1)
        Assert.Equal(CByte(1), rsp.DestAddress)
        Assert.Equal(New Byte() {1, 240, 16}, rsp.ExtendedDest)
        ' No source address was set on cmd, yet the frame carries 240.240.240.
        Assert.Equal(New Byte() {240, 240, 240}, rsp.ExtendedSrce)
        Assert.Equal(cmd.Command.Data, rsp.Data)
        Assert.Equal(CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE, rsp.SuppressResponse)
    End Sub

    <Fact>
    Public Sub CrcIsCcittMsbFirstFromZero()
        ' Check value of CRC-16 with polynomial &H1021, MSB first, seed 0, no final XOR.
        Dim text As Byte() = System.Text.Encoding.ASCII.GetBytes("123456789")
        ' &H31C3 is the published check value of this CRC-16 variant over "123456789".
        Assert.Equal(CUShort(&H31C3), CRC.Calculate(0, text, 0, text.Length))
        ' Chained through the seed, two halves give the same CRC.
        Assert.Equal(CUShort(&H31C3), CRC.Calculate(CRC.Calculate(0, text, 0, 4), text, 4, 5))
    End Sub

    <Fact>
    Public Sub HandheldFrameFailsCrcWhenOneByteChanges()
        Dim frame As Byte() = New WinCE.MSP.DeleteFileCommand("\Temp\a.txt").GetNextMessage()
        Assert.True(WinCE.MSP.Command.CheckCRC(frame, frame.Length))

        ' Flipping the lowest bit of one byte is a single-bit error, which a CRC-16 always
        ' detects.
        frame(14) = frame(14) Xor CByte(&H1)
        Assert.False(WinCE.MSP.Command.CheckCRC(frame, frame.Length))
    End Sub

End Class
