Imports QuabeRix.Connect

''' <summary>The auto test control board's jobs through ConnectMain against the device stand-in.</summary>
Public Class FamiliesTests_AutoTestControl
    Inherits ReaderFamilyTests
    ''' <summary>
    ''' The record tests below all start the device with "--records 3", so the device begins with
    ''' three records whose serials run AT000001 to AT000003.
    ''' </summary>
    Protected Overrides ReadOnly Property FamilyName As String = "AutoTestControl"
    Protected Overrides ReadOnly Property Addr As Integer = 5
    Protected Overrides ReadOnly Property EquptType As ConnectInfo.e_EquptType = ConnectInfo.e_EquptType.AutoTestControl

    <Fact>
    Public Sub Clock()
        Using d = Start(), l As New Link
            ' The read-back time has whole-second resolution, so the window opens one second
            ' before the write and closes one second after the read; a time cut down to the second
            ' still falls inside.
            Dim tBefore As Date = Date.Now.AddSeconds(-1)
            l.Achieved(l.Main.WriteTime(Info(d), False))
            ' Each byte of the reply prints as two hex digits, and those digits are parsed as
            ' decimal date fields, so each byte holds two decimal digits. For example, byte &H59
            ' becomes "59" and is read as 59.
            Dim s As String = BitConverter.ToString(l.Achieved(l.Main.ReadTime(Info(d)))).Replace("-", "")
            Assert.InRange(Date.ParseExact(s, "yyyyMMddHHmmss", Nothing), tBefore, Date.Now.AddSeconds(1))
        End Using
    End Sub

    <Fact>
    Public Sub RecordsAndPointer()
        Using d = Start("--records 3"), l As New Link
            Dim oInfo = Info(d)
            ' NewRecord counts the records not yet read, which is all three on a fresh start.
            Assert.Equal(3UI, CUInt(l.Achieved(l.Main.GetRecordInfo(oInfo))("NewRecord")))
            ' A count of 0 returns all three new records. The count of new records then drops to
            ' 0, so a read moves the pointer forward.
            Dim oRecords As List(Of Record) = l.Achieved(l.Main.ReadRecord(oInfo, Record.eRecordType.eCardRecord, 0))("Record")
            Assert.Equal({"AT000001", "AT000002", "AT000003"}, oRecords.Select(Function(r) CType(r, AutoTestRecord).SN))
            Assert.Equal(0UI, CUInt(l.Achieved(l.Main.GetRecordInfo(oInfo))("NewRecord")))
        End Using
    End Sub

    <Fact>
    Public Sub RecordsCountAboveTheNewOnesStopsAtTheNewest()
        Using d = Start("--records 3"), l As New Link
            Dim oInfo = Info(d)
            ' Asking for 10 records when only 3 are new returns 3 and leaves UploadAddr at 3
            ' rather than 10.
            Dim oRecords As List(Of Record) = l.Achieved(l.Main.ReadRecord(oInfo, Record.eRecordType.eCardRecord, 10))("Record")
            Assert.Equal(3, oRecords.Count)
            Assert.Equal(3UI, CUInt(l.Achieved(l.Main.GetRecordInfo(oInfo))("UploadAddr")))
        End Using
    End Sub

    <Fact>
    Public Sub RecordPointerAndReadFromAddress()
        Using d = Start("--records 3"), l As New Link
            ' Setting the pointer to 2 leaves one new record out of three (3 - 2 = 1).
            l.Achieved(l.Main.UpdateReocrdFlag(Info(d), Record.eRecordType.eCardRecord, 2, False))
            Assert.Equal(1UI, CUInt(l.Achieved(l.Main.GetRecordInfo(Info(d)))("NewRecord")))
            ' Reading two records from address 2 returns the second and third records, so
            ' addresses count from 1.
            Dim oRecords As List(Of Record) = l.Achieved(l.Main.ReadRecordOnFlay(Info(d), Record.eRecordType.eCardRecord, 2, 2))("Record")
            Assert.Equal({"AT000002", "AT000003"}, oRecords.Select(Function(r) CType(r, AutoTestRecord).SN))
        End Using
    End Sub

    <Fact>
    Public Sub ParameterWriteAndRead()
        Using d = Start(), l As New Link
            ' On a fresh device, the power reads as eight zero bytes and the voltage as 0;
            ' GetTemperature only has to complete.
            Assert.Equal(New Byte(7) {}, l.Run(Info(d), "GetReaderPowr"))
            Assert.Equal(0, CInt(l.Run(Info(d), "GetVoltage").current))
            l.Run(Info(d), "GetTemperature")
            l.Run(Info(d), "SetControllerCode", CByte(7))
            Assert.Equal(CByte(7), l.Run(Info(d), "GetControllerCode"))
            l.Run(Info(d), "SetSNTitle", "FC-8900A")
            ' The title reads back as the ASCII bytes of the string that was written.
            Assert.Equal(Text.Encoding.ASCII.GetBytes("FC-8900A"), l.Run(Info(d), "GetSNTitle"))
        End Using
    End Sub
End Class
