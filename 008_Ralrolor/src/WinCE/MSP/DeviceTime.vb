' Holds a device clock reading as separate date and time fields and converts it to and from
' DateTime and a fixed 10-byte wire layout. Serialize and Deserialize use the same order: the year
' goes in bytes 0–1 in BitConverter byte order, then month, day, hour, minute, second, DOW, Mode
' and Offset go in bytes 2–9.
Namespace WinCE.MSP
Friend Class DeviceTime
#Region "Fields"
    Public Year As Short
    Public Month As Byte
    Public Day As Byte
    Public Hour As Byte
    Public Minute As Byte
    Public Second As Byte
    Public DOW As Byte
    Public Mode As Byte
    Public Offset As Byte
#End Region

#Region "Methods"
    ''' <summary>
    ''' Milliseconds are dropped, DOW and Offset are left at 0 and Mode is always 2.
    ''' </summary>
    Public Shared Function FromDateTime(dt As DateTime) As DeviceTime
        Dim retval As New DeviceTime()
        retval.Year = CShort(dt.Year)
        retval.Month = CByte(dt.Month)
        retval.Day = CByte(dt.Day)
        retval.Hour = CByte(dt.Hour)
        retval.Minute = CByte(dt.Minute)
        retval.Second = CByte(dt.Second)
        retval.DOW = 0
        retval.Mode = 2
        retval.Offset = 0
        Return retval
    End Function

    Public Function ToDateTime() As DateTime
        ' DOW, Mode and Offset are ignored here, and an out-of-range field such as month 0 makes
        ' the DateTime constructor throw ArgumentOutOfRangeException.
        Dim retval As New DateTime(CInt(Year), CInt(Month), CInt(Day), CInt(Hour), CInt(Minute), CInt(Second))
        Return retval
    End Function

    ''' <summary>
    ''' Reads exactly 10 bytes starting at offset, so data must hold at least offset + 10 bytes.
    ''' </summary>
    Public Shared Function Deserialize(data() As Byte, offset As Integer) As DeviceTime
        Dim temp As New DeviceTime()

        temp.Year = BitConverter.ToInt16(data, offset)
        temp.Month = data(offset + 2)
        temp.Day = data(offset + 3)
        temp.Hour = data(offset + 4)
        temp.Minute = data(offset + 5)
        temp.Second = data(offset + 6)
        temp.DOW = data(offset + 7)
        temp.Mode = data(offset + 8)
        temp.Offset = data(offset + 9)

        Return temp
    End Function

    Public Function Serialize() As Byte()
        Dim retval As Byte() = New Byte(9) {}

        Buffer.BlockCopy(BitConverter.GetBytes(Year), 0, retval, 0, 2)
        retval(2) = Month
        retval(3) = Day
        retval(4) = Hour
        retval(5) = Minute
        retval(6) = Second
        retval(7) = DOW
        retval(8) = Mode
        retval(9) = Offset

        Return retval
    End Function

#End Region

End Class
End Namespace
